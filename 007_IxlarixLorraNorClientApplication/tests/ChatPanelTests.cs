using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading;
using System.Windows.Forms;
using System.IO;
using System.Xml;
using System.Xml.Xsl;
using Xunit;

namespace Ixlarix.LorraNor.ClientApplication.Controls.Tests
{
    public class ChatPanelTests
    {
        [Fact]
        public void AntiFloodHoldsTheNextMessageAndKeepsThreeEmoticons()
        {
            ChatPanel panel = new ChatPanel();
            panel.AntiFloodEnabled = true;
            panel.AntiFloodTiming = 1000;
            using (Form form = Ui.Show(panel))
            {
                List<string> sent = new List<string>();
                panel.MessageSent += (s, e) => sent.Add(e.MessageBody);
                RichTextBox text = (RichTextBox)panel.Controls.Find("rtxtMessage", true)[0];
                Button send = (Button)panel.Controls.Find("btnSendMessage", true)[0];

                text.Text = "ciao :) :) :) :) :)";
                send.PerformClick();
                Assert.Single(sent);
                Assert.Equal(3, Regex.Matches(sent[0], "<emo id=\":\\)\" />").Count);
                Assert.StartsWith("ciao", sent[0]);

                text.Text = "ancora";
                Assert.False(send.Enabled);
                DateTime until = DateTime.Now.AddSeconds(5);
                while (!send.Enabled && DateTime.Now < until)
                {
                    Application.DoEvents();
                    Thread.Sleep(20);
                    text.Text = text.Text == "ancora" ? "ancora!" : "ancora";
                }
                send.PerformClick();
                Assert.Equal(2, sent.Count);
            }
        }

        [Fact]
        public void MessagesAreKeptAsChatXml()
        {
            ChatPanel panel = new ChatPanel();
            using (Form form = Ui.Show(panel))
            {
                // The program renders the chat through Themes/chat.xsl beside the exe (the test
                // runner's folder here): an identity stylesheet stands in for it.
                Ui.Field<XslCompiledTransform>(panel, "transformer").Load(XmlReader.Create(new StringReader(
                    "<xsl:stylesheet version='1.0' xmlns:xsl='http://www.w3.org/1999/XSL/Transform'>" +
                    "<xsl:template match='@*|node()'><xsl:copy><xsl:apply-templates select='@*|node()'/></xsl:copy></xsl:template></xsl:stylesheet>")));
                panel.AppendSystemMessage("Benvenuto :)");
                panel.AppendUserMessage("mario", "ciao a <b>tutti</b>");
                panel.AppendSponsorMessage("logo.png", "Lo sponsor", "http://sponsor.example/");

                Func<string, string[]> nodes = name => Ui.Field<XmlDocument>(panel, name).DocumentElement.ChildNodes.Cast<XmlElement>()
                    .Select(n => n.Name + "|" + n.GetAttribute("user") + "|" + n.GetAttribute("filename") + "|" + n.InnerXml).ToArray();
                string system = "systemmessage|||Benvenuto <emo id=\":)\" />", user = "chatmessage|mario||ciao a <b>tutti</b>",
                    sponsor = "sponsor||logo.png|";
                Assert.Equal(new[] { system, user, sponsor }, nodes("document"));
                Assert.Equal(new[] { user, sponsor }, nodes("documentChat"));
                Assert.Equal(new[] { system }, nodes("documentEvent"));
                XmlElement message = (XmlElement)Ui.Field<XmlDocument>(panel, "documentChat").DocumentElement.FirstChild;
                Assert.Matches("^[0-9]{2}:[0-9]{2}:[0-9]{2}$", message.GetAttribute("timestamp"));
            }
        }
    }
}
