/*
 * Checks that a Compositer for a PanelRig node yields just "?" before any parameter, then builds
 * the hardware-info service URL on port 7744 from its network address and one added parameter.
 */
using Teltatro.Pool.Server;
using Xunit;
using static Teltatro.Pool.Globals.Declare;

namespace Teltatro.Tests
{
    public class CompositerTests
    {
        [Fact]
        public void PanelRigNodeComposesHardwareInfoUrl()
        {
            var compositer = new Compositer(NodeType.PanelRig) { NetworkAddress = "127.0.0.1" };
            Assert.Equal("?", compositer.UrlComposite());
            compositer.AddParameter("TYP", "GPU");
            Assert.Equal("http://127.0.0.1:7744/api/AriadneHardwareInfo?TYP=GPU", compositer.URLService + compositer.UrlComposite());
        }
    }
}
