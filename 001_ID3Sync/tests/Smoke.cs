using Xunit;
public class Smoke { [Fact] public void Works() { Assert.Equal("Blues", ID3Sync.IO.ID3v1.GetGenreName(0)); } }
