using System.Collections;
using Ixlarix.CommunicationLayer;
using pelvibex;
using Xunit;

namespace Ixlarix.GameManagement.Tests
{
    public class ZipLibTests
    {
        [Fact]
        public void MatchStepsComeBackFromTheCompressedReply()
        {
            // The server keeps each step compressed and the reply compresses them all once more.
            string[] models = { "<match id=\"1\" status=\"2\" />", "<match id=\"1\" status=\"3\" />", "<chat text=\"Però, che città!\" />" };
            ArrayList steps = new ArrayList();
            foreach (string model in models)
                steps.Add(ZipLib.GetCompressedString(model));
            GameProtocolMessageFactory factory = new GameProtocolMessageFactory();
            IMessage reply = factory.CreateResponseMessageGetMatchSteps(factory.CreateCommandMessageGetMatchSteps(), steps);

            Assert.DoesNotContain("<step>", reply.Body);
            ArrayList readSteps;
            GameProtocolMessageInterpreter.ParseMessageGetMatchSteps(ZipLib.GetDecompressedString(reply.Body), out readSteps);
            Assert.Equal(models, readSteps.ToArray());
        }
    }
}
