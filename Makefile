# One entry point for the whole repository; see README.md.
#   make check    install what the build needs, build everything, run all tests
#   make start    start MediaAudioCutter with its stand-ins
#   make example FILE=song.mp3 ARGS="title=New"   run the ID3Sync example
SHELL := /bin/bash
export MONO_IOMAP := all
RUNNER := $(HOME)/.nuget/packages/xunit.runner.console/2.9.3/tools/net48
OUT := $(CURDIR)/build
BIN := bin/Debug/net48
DOTNET_BUILD := dotnet build -nologo -v q -clp:ErrorsOnly
# The services stand-in: port on this machine, expiry of uploads in minutes, data folder.
PORT ?= 8731
EXPIRY ?= 60
SERVER := mono stubs/dbsMediaAudioCutter/$(BIN)/dbsMediaAudioCutter.exe
TESTS := ID3Sync/tests/$(BIN)/ID3Sync.Tests.dll MediaAudioCutter/tests/$(BIN)/MediaAudioCutter.Tests.dll

.PHONY: check install build test start example

check: install build test

install:
	apt-get update -qq
	DEBIAN_FRONTEND=noninteractive apt-get install -y -qq --no-install-recommends \
		mono-complete xvfb xauth ffmpeg vorbis-tools libtag1-dev g++ make xdg-utils >/dev/null

build:
	$(MAKE) -C stubs/WMVCore
	$(DOTNET_BUILD) stubs/enhAacPlusEnc/enhAacPlusEnc.vbproj
	$(DOTNET_BUILD) stubs/dbsMediaAudioCutter/dbsMediaAudioCutter.vbproj
	$(DOTNET_BUILD) ID3Sync/tests/ID3Sync.Tests.csproj
	$(DOTNET_BUILD) ID3Sync/example/ID3SyncExample.csproj
	$(DOTNET_BUILD) MediaAudioCutter/tests/MediaAudioCutter.Tests.vbproj
	for t in $(TESTS); do cp $(RUNNER)/* $$(dirname $$t)/; done

# Each test assembly runs under Mono, from a copy of xunit's console runner beside it (so that
# Application.ExecutablePath is the test folder), with HOME in a scratch folder (Mono keeps the
# registry under $HOME/.mono/registry), forms under Xvfb and the services stand-in on this machine.
test:
	rm -rf $(OUT) && mkdir -p $(OUT)/home $(OUT)/data
	Xvfb -displayfd 3 -screen 0 1024x768x24 -nolisten tcp 3> $(OUT)/display 2> /dev/null & echo $$! > $(OUT)/xvfb.pid
	$(SERVER) $(PORT) $(EXPIRY) $(OUT)/data > $(OUT)/server.log & echo $$! > $(OUT)/server.pid; sleep 2
	for i in $$(seq 50); do [ -s $(OUT)/display ] && break; sleep 0.2; done
	-for t in $(TESTS); do (cd $$(dirname $$t) && DISPLAY=:$$(cat $(OUT)/display) HOME=$(OUT)/home DBS_DATA=$(OUT)/data \
		http_proxy=http://127.0.0.1:$(PORT) mono xunit.console.exe $$(basename $$t) -noappdomain -parallel none -xml $(OUT)/$$(basename $$t).xml); done
	kill $$(cat $(OUT)/server.pid) $$(cat $(OUT)/xvfb.pid)
	@cat $(OUT)/*.xml | grep -o '<assembly [^>]*' | \
		sed -E 's/.* passed="([0-9]+)" failed="([0-9]+)".*errors="([0-9]+)".*/\1 \2 \3/' | \
		awk '{p+=$$1; f+=$$2+$$3} END {print p " passed, " f " failed"}' | tee $(OUT)/summary.txt
	@grep -q ' 0 failed' $(OUT)/summary.txt && [ "$$(ls $(OUT)/*.xml | wc -l)" = "$(words $(TESTS))" ]

# Starts the services stand-in, runs the program with http_proxy pointing at it (under Xvfb when
# there is no display), and stops the server when the program ends.
start: build
	mkdir -p $(OUT)/data
	$(SERVER) $(PORT) $(EXPIRY) $(OUT)/data & trap "kill $$!" EXIT INT TERM; sleep 2; \
	cd MediaAudioCutter/src/$(BIN) && http_proxy=http://127.0.0.1:$(PORT) \
		$$([ -n "$$DISPLAY" ] || echo xvfb-run -a) mono MediaAudioCutter.exe

example:
	$(DOTNET_BUILD) ID3Sync/example/ID3SyncExample.csproj
	mono ID3Sync/example/$(BIN)/ID3SyncExample.exe "$(FILE)" $(ARGS)
