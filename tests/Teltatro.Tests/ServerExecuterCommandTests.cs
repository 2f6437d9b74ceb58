/*
 * Checks ServerExecuterCommand.Exec against a local HttpListener that answers two requests in
 * turn, first with status 200 and then with 500, both carrying the same JSON body.
 */
using System.Net;
using System.Text;
using System.Threading.Tasks;
using Teltatro.Pool.Server;
using Xunit;
using static Teltatro.Pool.Globals.Declare;

namespace Teltatro.Tests
{
    public class ServerExecuterCommandTests
    {
        [Fact]
        public void ExecGetsTheServiceAndGivesZeroOnFailure()
        {
            var exec = new ServerExecuterCommand(NodeType.PingRig);
            exec.Compositer.NetworkAddress = "127.0.0.1";
            exec.Compositer.AddParameter("ID", "7");
            string request = null;
            using (var listener = new HttpListener())
            {
                listener.Prefixes.Add("http://127.0.0.1:7744/");
                listener.Start();
                // The responder serves one request per status and then ends, so each Exec call
                // inside the using block consumes one; request is set on this task and read only
                // after Exec returns.
                Task.Run(() =>
                {
                    foreach (var status in new[] { 200, 500 })
                    {
                        var ctx = listener.GetContext();
                        request = ctx.Request.HttpMethod + " " + ctx.Request.Url.PathAndQuery;
                        ctx.Response.StatusCode = status;
                        var body = Encoding.UTF8.GetBytes("{\"state\":1}");
                        ctx.Response.OutputStream.Write(body, 0, body.Length);
                        ctx.Response.Close();
                    }
                });
                Assert.Equal("{\"state\":1}", exec.Exec());
                Assert.Equal("GET /api/AriadneState?ID=7", request);
                // The 500 reply still has the JSON body, so getting "0" shows that a failing
                // status is turned into zero rather than passed through.
                Assert.Equal("0", exec.Exec());
            }
            // Once the listener is disposed, the connection itself fails, and Exec is expected to
            // give "0" then as well.
            Assert.Equal("0", exec.Exec());
        }
    }
}
