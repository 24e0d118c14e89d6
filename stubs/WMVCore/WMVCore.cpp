// A stand-in for the Windows Media Format SDK's metadata editor (WMVCore.dll), built on TagLib.
// WMCreateEditor returns one object with two COM interfaces, IWMMetadataEditor2 and
// IWMHeaderInfo3, whose vtable slots follow the declarations in ID3Sync/src/IO/WMA.cs.
// Title, Author and Description are TagLib's title, artist and comment; any other name is an
// ASF attribute. Stream numbers are ignored: every attribute is file-level. A string that is set
// must end in its terminator (WMT_TYPE_STRING is null-terminated), as GetAttributeByName's does.
#include <cstdint>
#include <cstring>
#include <taglib/asffile.h>
#include <taglib/asftag.h>

typedef int32_t HRESULT;
typedef char16_t WCHAR;
struct GUID { uint32_t d1; uint16_t d2, d3; uint8_t d4[8]; };

static const HRESULT S_OK = 0, E_NOTIMPL = 0x80004001, E_NOINTERFACE = 0x80004002,
	E_POINTER = 0x80004003, E_FAIL = 0x80004005, E_INVALIDARG = 0x80070057,
	E_UNEXPECTED = 0x8000FFFF, E_ACCESSDENIED = 0x80070005, E_BUFFER = 0x8007007A,
	ASF_E_NOTFOUND = 0xC00D07F0, NS_E_FILE_OPEN_FAILED = 0xC00D001D;
enum { T_DWORD, T_STRING, T_BINARY, T_BOOL, T_QWORD, T_WORD, T_GUID };

static const GUID IID_IUnknown = {0x00000000, 0x0000, 0x0000, {0xC0,0,0,0,0,0,0,0x46}};
static const GUID IID_Editor2 = {0x203CFFE3, 0x2E18, 0x4fdf, {0xB5,0x9D,0x6E,0x71,0x53,0x05,0x34,0xCF}};
static const GUID IID_Header3 = {0x15CC68E3, 0x27CC, 0x4ecd, {0xB2,0x22,0x3F,0x5D,0x02,0xD8,0x0B,0xD5}};

static TagLib::String FromUtf16(const WCHAR *s, size_t bytes) {
	return TagLib::String(TagLib::ByteVector((const char *)s, bytes), TagLib::String::UTF16LE);
}
static TagLib::String FromUtf16(const WCHAR *s) {
	size_t n = 0;
	while (s[n]) n++;
	return FromUtf16(s, n * 2);
}

// Interfaces without destructors, so each vtable holds exactly the slots below. Slots whose
// parameters are left out are never called and answer E_NOTIMPL.
struct IUnknownLike {
	virtual HRESULT QueryInterface(const GUID *iid, void **out) = 0;
	virtual uint32_t AddRef() = 0;
	virtual uint32_t Release() = 0;
};
struct IEditor2 : IUnknownLike {
	virtual HRESULT Open(const WCHAR *name) = 0;
	virtual HRESULT Close() = 0;
	virtual HRESULT Flush() = 0;
	virtual HRESULT OpenEx() { return E_NOTIMPL; }
};
struct IHeader3 : IUnknownLike {
	virtual HRESULT GetAttributeCount() { return E_NOTIMPL; }
	virtual HRESULT GetAttributeByIndex() { return E_NOTIMPL; }
	virtual HRESULT GetAttributeByName(uint16_t *stream, const WCHAR *name, int32_t *type,
		uint8_t *value, uint16_t *length) = 0;
	virtual HRESULT SetAttribute(uint16_t stream, const WCHAR *name, int32_t type,
		const uint8_t *value, const uint16_t *length) = 0;
	virtual HRESULT GetAttributeCountEx() { return E_NOTIMPL; }
	virtual HRESULT GetAttributeIndices() { return E_NOTIMPL; }
	virtual HRESULT GetAttributeByIndexEx() { return E_NOTIMPL; }
	virtual HRESULT ModifyAttribute() { return E_NOTIMPL; }
	virtual HRESULT AddAttribute() { return E_NOTIMPL; }
	virtual HRESULT DeleteAttribute() { return E_NOTIMPL; }
};

class Editor final : public IEditor2, public IHeader3 {
	uint32_t refs = 1;
	TagLib::ASF::File *file = nullptr;
	TagLib::ASF::Tag *tag() { return file->tag(); }

public:
	~Editor() { delete file; }

	HRESULT QueryInterface(const GUID *iid, void **out) override {
		if (!out) return E_POINTER;
		if (!memcmp(iid, &IID_IUnknown, 16) || !memcmp(iid, &IID_Editor2, 16))
			*out = static_cast<IEditor2 *>(this);
		else if (!memcmp(iid, &IID_Header3, 16))
			*out = static_cast<IHeader3 *>(this);
		else { *out = nullptr; return E_NOINTERFACE; }
		AddRef();
		return S_OK;
	}
	uint32_t AddRef() override { return __sync_add_and_fetch(&refs, 1); }
	uint32_t Release() override {
		uint32_t n = __sync_sub_and_fetch(&refs, 1);
		if (!n) delete this;
		return n;
	}

	HRESULT Open(const WCHAR *name) override {
		if (!name) return E_INVALIDARG;
		Close();
		file = new TagLib::ASF::File(FromUtf16(name).toCString(true), false);
		if (file->isValid()) return S_OK;
		Close();
		return NS_E_FILE_OPEN_FAILED;
	}
	HRESULT Close() override { delete file; file = nullptr; return S_OK; }
	HRESULT Flush() override {
		if (!file) return E_UNEXPECTED;
		if (file->readOnly()) return E_ACCESSDENIED;
		return file->save() ? S_OK : E_FAIL;
	}

	HRESULT GetAttributeByName(uint16_t *, const WCHAR *name, int32_t *type,
		uint8_t *value, uint16_t *length) override {
		if (!file) return E_UNEXPECTED;
		if (!name || !type || !length) return E_INVALIDARG;
		TagLib::String key = FromUtf16(name), text;
		TagLib::ByteVector data;
		bool isText = true;
		if (key == "Title") text = tag()->title();
		else if (key == "Author") text = tag()->artist();
		else if (key == "Description") text = tag()->comment();
		else {
			TagLib::ASF::AttributeList list = tag()->attribute(key);
			if (list.isEmpty()) return ASF_E_NOTFOUND;
			const TagLib::ASF::Attribute &a = list.front();
			isText = false;
			uint32_t u32; uint64_t u64; uint16_t u16;
			switch (a.type()) {
			case TagLib::ASF::Attribute::UnicodeType: isText = true; text = a.toString(); break;
			case TagLib::ASF::Attribute::BytesType: *type = T_BINARY; data = a.toByteVector(); break;
			case TagLib::ASF::Attribute::GuidType: *type = T_GUID; data = a.toByteVector(); break;
			case TagLib::ASF::Attribute::BoolType: *type = T_BOOL; u32 = a.toBool();
				data = TagLib::ByteVector((const char *)&u32, 4); break;
			case TagLib::ASF::Attribute::DWordType: *type = T_DWORD; u32 = a.toUInt();
				data = TagLib::ByteVector((const char *)&u32, 4); break;
			case TagLib::ASF::Attribute::QWordType: *type = T_QWORD; u64 = a.toULongLong();
				data = TagLib::ByteVector((const char *)&u64, 8); break;
			case TagLib::ASF::Attribute::WordType: *type = T_WORD; u16 = a.toUShort();
				data = TagLib::ByteVector((const char *)&u16, 2); break;
			default: return E_FAIL;
			}
		}
		if (isText) {
			if (text.isEmpty() && (key == "Title" || key == "Author" || key == "Description"))
				return ASF_E_NOTFOUND;
			*type = T_STRING;
			data = text.data(TagLib::String::UTF16LE);
			data.append(TagLib::ByteVector(2, '\0'));
		}
		if (data.size() > 0xFFFF) return E_FAIL;
		uint16_t room = *length;
		*length = (uint16_t)data.size();
		if (!value) return S_OK;
		if (room < data.size()) return E_BUFFER;
		memcpy(value, data.data(), data.size());
		return S_OK;
	}

	HRESULT SetAttribute(uint16_t, const WCHAR *name, int32_t type,
		const uint8_t *value, const uint16_t *length) override {
		if (!file) return E_UNEXPECTED;
		if (!name || !length || (*length && !value)) return E_INVALIDARG;
		TagLib::String key = FromUtf16(name);
		size_t n = *length;
		uint64_t num = 0;
		if (n) memcpy(&num, value, n < 8 ? n : 8);  // little-endian host
		TagLib::ASF::Attribute a;
		switch (type) {
		case T_STRING: {
			// A string value ends in its two-byte terminator and the length counts it, so the last
			// character is taken to be that terminator, whatever it holds; any zeros before it go too.
			n = n >= 2 ? n - 2 : 0;
			while (n >= 2 && !value[n - 2] && !value[n - 1]) n -= 2;
			TagLib::String s = FromUtf16((const WCHAR *)value, n & ~(size_t)1);
			if (key == "Title") { tag()->setTitle(s); return S_OK; }
			if (key == "Author") { tag()->setArtist(s); return S_OK; }
			if (key == "Description") { tag()->setComment(s); return S_OK; }
			a = TagLib::ASF::Attribute(s);
			break;
		}
		case T_DWORD: if (n != 4) return E_INVALIDARG; a = TagLib::ASF::Attribute((unsigned int)num); break;
		case T_QWORD: if (n != 8) return E_INVALIDARG; a = TagLib::ASF::Attribute((unsigned long long)num); break;
		case T_WORD: if (n != 2) return E_INVALIDARG; a = TagLib::ASF::Attribute((unsigned short)num); break;
		case T_BOOL: if (n != 4) return E_INVALIDARG; a = TagLib::ASF::Attribute(num != 0); break;
		case T_BINARY: a = TagLib::ASF::Attribute(TagLib::ByteVector((const char *)value, n)); break;
		default: return E_NOTIMPL;
		}
		if (key == "Title" || key == "Author" || key == "Description") return E_INVALIDARG;
		tag()->setAttribute(key, a);
		return S_OK;
	}
};

extern "C" __attribute__((visibility("default"))) HRESULT WMCreateEditor(void **ppEditor) {
	if (!ppEditor) return E_POINTER;
	*ppEditor = static_cast<IEditor2 *>(new Editor());
	return S_OK;
}
