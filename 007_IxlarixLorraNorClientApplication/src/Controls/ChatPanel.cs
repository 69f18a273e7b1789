/*
 * Renders a chat conversation in three browser tabs from three XML documents. One document
 * receives every appended entry, one holds only system events, and one backs the chat tab. After
 * each append the code runs a single XSLT stylesheet over the whole affected document and replaces
 * that browser's page with the result. Outgoing text goes from the input box through emoticon
 * capping, XML escaping and tagging, and is then handed to MessageSent subscribers instead of
 * being appended here. Before each re-render the scroll offset is saved when auto-scroll is off,
 * and the DocumentCompleted handlers then jump to the element with id bottom or restore that
 * offset.
 */
using System;
using System.IO;
using System.Windows.Forms;
using System.Xml;
using System.Xml.Xsl;
using System.Xml.XPath;
using System.Text;
using System.Text.RegularExpressions;
using log4net;

namespace Ixlarix.LorraNor.ClientApplication.Controls
{
  public class ChatPanel : System.Windows.Forms.UserControl
  {
    private const int MAX_MESSAGES = 5000;

    #region Private variables
    private ILog logger;
    
    private System.ComponentModel.IContainer components;
    private System.Windows.Forms.ToolStrip toolStrip1;
    private System.Windows.Forms.ToolStripDropDownButton toolStripEmoticons;
    private System.Windows.Forms.TableLayoutPanel tableLayoutPanel2;
    private System.Windows.Forms.Button btnSendMessage;
    private System.Windows.Forms.RichTextBox rtxtMessage;
    private System.Windows.Forms.WebBrowser webChat;
    private System.Windows.Forms.ToolStripButton toolStripSave;
    private System.Windows.Forms.ToolStripButton toolStripAutoScroll;
    private System.Windows.Forms.ToolStripButton toolStripClear;
    private System.Windows.Forms.TabControl TabChats;
    private System.Windows.Forms.TabPage tabchat;
    private System.Windows.Forms.TabPage tabEvent;
    private System.Windows.Forms.WebBrowser webChatEvents;
    private System.Windows.Forms.TableLayoutPanel tableLayoutPanel3;
    private System.Windows.Forms.TabPage tabComplete;
    private System.Windows.Forms.WebBrowser webComplete;

    /// <summary>
    /// Backs the Completo tab. Every Append method adds its entry here, and SaveConversation
    /// exports this document.
    /// </summary>
    private XmlDocument document;
    /// <summary>
    /// Backs the Eventi tab. It receives only the system lines added by AppendSystemMessage and
    /// AppendTrillMessage.
    /// </summary>
    private XmlDocument documentEvent;
    /// <summary>
    /// Backs the Chat tab. It receives user messages, sponsor entries and AppendTrillMessage lines.
    /// </summary>
    private XmlDocument documentChat;
    /// <summary>
    /// One stylesheet renders all three documents and also produces the saved file.
    /// </summary>
    private XslCompiledTransform transformer;
    /// <summary>
    /// Cached root elements of the three documents. Clear empties them with RemoveAll, so the
    /// documents themselves are reused.
    /// </summary>
    private XmlElement rootNode;
    private XmlElement rootEventNode;
    private XmlElement rootChatNode;


    private String emoticonsFolder;

    /// <summary>
    /// Delegate types used with Invoke to rerun Clear and the three Update methods on the UI
    /// thread.
    /// </summary>
    private delegate void ClearCallback();
    private delegate void UpdateChatPanelCallback();

    /// <summary>
    /// Vertical offsets read from each page's body just before it is replaced while auto-scroll is
    /// off. The matching DocumentCompleted handler restores them.
    /// </summary>
    private int currentScrollPositionComplete;
    private int currentScrollPositionEvent;
    private int currentScrollPosition;

    /// <summary>
    /// Mirrors the pushpin toolbar button; both start switched on.
    /// </summary>
    private Boolean autoScrollEnabled;

    private String regexEmoticonString = "";

    /// <summary>
    /// Each row maps typed text (column 0) to the id written into an emo tag (column 1).
    /// ParseForEmoticons applies the rows in order to text whose &amp;, &lt; and &gt; are already
    /// escaped, so keys holding &amp;amp; or &amp;lt; match what the user typed with a bare &amp;
    /// or &lt;. For example, (&amp;) is escaped to (&amp;amp;) and becomes the (dog) tag. Order
    /// matters because each row sees the output of earlier ones: :-) becomes id :) only after the
    /// :) row has run, so it is not rewritten again.
    /// </summary>
    internal static string[,] EmoticonsConversionTable =
        new string[,]  {     {"(dog)", "(dog)"},
                             {"(&amp;)", "(dog)"},
                             {"<:o)", "(prt)"},
                             {"&lt;:o)", "(prt)"},
                             {":)", ":)"},
                             {":-)", ":)"},
                             {":D", ":D"},
                             {":d", ":D"},
                             {":-D", ":D"},
                             {":-d", ":D"},
                             {";-)", ";-)"},
                             {";)", ";-)"},
                             {":-O", ":-O"},
                             {":O", ":-O"},
                             {":o", ":-O"},
                             {":-o", ":-O"},
                             {":P", ":P"},
                             {":-P", ":P"},
                             {":-p", ":P"},
                             {":p", ":P"},
                             {"(H)", "(H)"},
                             {"(h)", "(H)"},
                             {":@", ":@"},
                             {":-@", ":@"},
                             {":S", ":S"},
                             {":s", ":S"},
                             {":-S", ":S"},
                             {":-s", ":S"},
                             {":$", ":$"},
                             {":-$", ":$"},
                             {":(", ":("},
                             {":-(", ":("},
                             {":'(", ":'("},
                             {":|", ":|"},
                             {":-|", ":|"},
                             {"(A)", "(A)"},
                             {"(a)", "(A)"},
                             {"(6)", "(6)"},
                             {"8-|", "8-|"},
                             {":-#", ":-#"},
                             {":#", ":-#"},
                             {":-*", ":-*"},
                             {":^)", ":^)" },
                             {"|-)", "|-)"},
                             {"(Y)", "(Y)"},
                             {"(y)", "(Y)"},
                             {"(B)", "(B)"},
                             {"(b)", "(B)"},
                             {"({)", "({)"},
                             {"(8)", "(8)"},
                             {"(*)", "(*)"},
                             {"(O)", "(O)"},
                             {"(o)", "(O)"},
                             {"(sn)", "(sn)"},
                             {"(pi)", "(pi)"},
                             {"(au)", "(au)"},
                             {"(um)", "(um)"},
                             {"(co)", "(co)"},
                             {"(st)", "(st)"},
                             {"(mo)", "(mo)"},
                             {"(ap)", "(ap)"},
                             {"(ip)", "(ip)"},
                             {"(li)", "(li)"},
                             {"8o|", "8o|"},
                             {"^o)", "^o)"},
                             {"+o(", "+o("},
                             {"*-)", "*-)"},
                             {"8-)", "8-)"},
                             {"(C)", "(C)"},
                             {"(c)", "(C)"},
                             {"(N)", "(N)"},
                             {"(n)", "(N)"},
                             {"(D)", "(D)"},
                             {"(d)", "(D)"},
                             {"(Z)", "(Z)"},
                             {"(z)", "(Z)"},
                             {"(})", "(})"},
                             {"(^)", "(^)"},
                             {"(U)", "(U)"},
                             {"(u)", "(U)"},
                             {"(G)", "(G)"},
                             {"(g)", "(G)"},
                             {"(W)", "(W)"},
                             {"(w)", "(W)"},
                             {"(~)", "(~)"},
                             {"(I)", "(I)"},
                             {"(i)", "(I)"},
                             {"(S)", "(S)"},
                             {"(E)", "(E)"},
                             {"(K)", "(K)"},
                             {"(k)", "(K)"},
                             {"(F)", "(F)"},
                             {"(f)", "(F)"},
                             {"(L)", "(L)"},
                             {"(l)", "(L)"},
                             {"(#)", "(#)"},
                             {"(@)", "(@)"}};

    /// <summary>
    /// Blank page shown in each browser at start-up and after Clear, until the first stylesheet
    /// render replaces it.
    /// </summary>
    private static string BaseHtmlDocument =
        "\r\n        <html>" +
        "\r\n          <head>" +
        "\r\n            <title>chat</title>" +
        "\r\n            <meta http-equiv=\"Content-Type\" content=\"text/html; charset=utf-8\" /> " +
        "\r\n            <style type=\"text/css\">" +
        "\r\n              body" +
        "\r\n              {" +
        "\r\n              margin: 5px;" +
        "\r\n              padding: 0px;" +
        "\r\n              font: normal 11.25pt \"Tahoma\", Verdana, Arial, Helvetica, sans-serif;" +
        "\r\n              line-height: 1.8em;" +
        "\r\n              border: solid 1px #333333;" +
        "\r\n              }" +
        "\r\n              p" +
        "\r\n              {" +
        "\r\n              margin: 0px;" +
        "\r\n              }" +
        "\r\n            </style>" +
        "\r\n          </head>" +
        "\r\n          <body></body>" +
        "\r\n        </html>";
    #endregion

    #region Properties
    #region FontName
    /// <summary>
    /// The font fields are static, so setting them affects every ChatPanel at once. New values
    /// reach a page only on its next re-render, where they are passed as stylesheet parameters.
    /// </summary>
    private static string fontName = "Tahoma";
    public static string ChatFontName
    {
      set
      {
        fontName = value;
      }
    }
    #endregion

    #region FontColor
    private static string fontColor = "#000000";
    public static string ChatFontColor
    {
      set
      {
        fontColor = value;
      }
    }
    #endregion

    #region FontSize
    private static float fontSize = 11.25f;
    /// <summary>
    /// Write-only. The float is handed unchanged to the stylesheet as the fontSize parameter.
    /// </summary>
    public static float ChatFontSize
    {
      set
      {
        fontSize = value;
      }
    }
    #endregion

    /// <summary>
    /// Anti-flood state. When enabled, a successful send clears canSendMessage and starts the
    /// timer, and the timer's tick sets it back.
    /// </summary>
    private System.Windows.Forms.Timer antiFloodTimer;
    private Boolean antiFloodEnabled;
    private int antiFloodTiming;
    private Boolean canSendMessage;

    public Boolean AntiFloodEnabled
    {
      get { return antiFloodEnabled; }
      set { antiFloodEnabled = value; }
    }

    /// <summary>
    /// Exposed as long but stored as int through a cast. The timer's Interval is assigned from
    /// antiFloodTiming in the constructor.
    /// </summary>
    public long AntiFloodTiming
    {
      get { return antiFloodTiming; }
      set { antiFloodTiming = (int)value; }
    }

    #region EmoticonsEnabled
    /// <summary>
    /// Setting the flag rebuilds the CSS fragment passed to the stylesheet as backgroundImageTag: a
    /// tiled file URL to themes\ChatBG.jpg under the startup folder, or an empty string when
    /// cleared. The fragment starts empty and is built only when this setter runs.
    /// </summary>
    public static Boolean BackgroundImageEnabled
    {
      get { return backgroundImageEnabled; }
      set
      {
        backgroundImageEnabled = value;
        if (backgroundImageEnabled)
        {
          backgroundImageTag = "background-image: url(file:///" + Application.StartupPath + "\\themes\\ChatBG.jpg);\r\n background-repeat: repeat;";
        }
        else
        {
          backgroundImageTag = "";
        }

      }
    }

    private static bool backgroundImageEnabled = true;
    private static String backgroundImageTag = "";
    /// <summary>
    /// Built once in the constructor from regexEmoticonString. AntiFloodText uses it to find
    /// emoticons in outgoing text.
    /// </summary>
    private System.Text.RegularExpressions.Regex reEmoticons;
    #endregion
    #endregion

    #region Constructors and Finalizers
    public ChatPanel()
    {
      // Any failure during construction is logged and rethrown, so the control is never created
      // half-initialised.
      try
      {
        logger = LogManager.GetLogger(this.GetType());

        InitializeComponent();
        // Handlers are attached after InitializeComponent because the controls exist only from
        // that point.
        btnSendMessage.Click += new EventHandler(OnSendMessage);
        rtxtMessage.KeyPress += new KeyPressEventHandler(OnKeyPress);
        rtxtMessage.TextChanged += new EventHandler(OnTextChanged);

        // Starts disabled; OnTextChanged enables it once the box holds non-blank text.
        btnSendMessage.Enabled = false;

        // Each browser gets the blank page now. Its own DocumentCompleted handler applies the
        // scroll rule after every later re-render.
        webComplete.DocumentText = BaseHtmlDocument;
        webComplete.DocumentCompleted += new WebBrowserDocumentCompletedEventHandler(OnChatCompleteCompleted);

        webChat.DocumentText = BaseHtmlDocument;
        webChat.DocumentCompleted += new WebBrowserDocumentCompletedEventHandler(OnDocumentCompleted);

        webChatEvents.DocumentText = BaseHtmlDocument;
        webChatEvents.DocumentCompleted += new WebBrowserDocumentCompletedEventHandler(OnEventCompleted);

        autoScrollEnabled = true;
        currentScrollPosition = 0;
        currentScrollPositionComplete = 0;
        currentScrollPositionEvent = 0;

        transformer = new XslCompiledTransform();

        // Each document starts as an empty chat root, and every render passes the whole document
        // to the stylesheet.
        document = new XmlDocument();
        document.LoadXml("<?xml version=\"1.0\" encoding=\"UTF-8\"?><chat></chat>");

        documentEvent = new XmlDocument();
        documentEvent.LoadXml("<?xml version=\"1.0\" encoding=\"UTF-8\"?><chat></chat>");

        documentChat = new XmlDocument();
        documentChat.LoadXml("<?xml version=\"1.0\" encoding=\"UTF-8\"?><chat></chat>");

        rootNode = document.DocumentElement;
        rootEventNode = documentEvent.DocumentElement;
        rootChatNode = documentChat.DocumentElement;

        string correctedPath = Application.StartupPath.Replace("\\", "//");
        emoticonsFolder = "file://" + correctedPath + "//Emoticons//";

        string stylesheetPath = Application.StartupPath + @"/Themes/chat.xsl";

        // If the stylesheet file is absent, only an error is logged and construction continues.
        // Every later render depends on this file.
        if (File.Exists(stylesheetPath))
        {
          transformer.Load(stylesheetPath);
        }
        else
        {
          logger.ErrorFormat("Unable to load stylesheet {0}", stylesheetPath);
        }

        // The emoticon picker is hosted inside the drop-down and sized to it. Its selection event
        // appends the chosen text to the input box.
        ToolStripEmoticonsPanelTable emoticonsPanel = new ToolStripEmoticonsPanelTable();
        emoticonsPanel.EmoticonSelected += new EmoticonSelectedEventHandler(OnEmoticonSelected);

        toolStripEmoticons.DropDown.SuspendLayout();
        toolStripEmoticons.DropDown.Padding = Padding.Empty;
        emoticonsPanel.Width = toolStripEmoticons.DropDown.Width;
        emoticonsPanel.Height = toolStripEmoticons.DropDown.Height;
        toolStripEmoticons.DropDown.Items.Add(emoticonsPanel);
        toolStripEmoticons.DropDown.ResumeLayout();


        // Defaults: sending allowed, anti-flood off, and a 1000 ms cooldown ready for when the
        // flag is turned on.
        canSendMessage = true;
        antiFloodEnabled = false;
        antiFloodTiming = 1000;
        antiFloodTimer = new Timer();
        antiFloodTimer.Interval = antiFloodTiming;
        antiFloodTimer.Tick += new EventHandler(OnAntiFloodTimer);
        antiFloodTimer.Enabled = false;

        // The regex must exist before the first send, because OnSendMessage calls AntiFloodText.
        regexEmoticonString = CreateRegexEmoticonString();
        reEmoticons = new Regex(regexEmoticonString);

        String emoticonRegistryPath = @"Software\LorraNor.it\LorraNor\General\Emoticons";
        // Reads the emoticon setting with true as the default, so a missing value keeps emoticons
        // on. AppendUserMessage reads it again for every message.
        emoticonsEnabled = Convert.ToBoolean(Microsoft.Win32.Registry.CurrentUser.GetValue(emoticonRegistryPath, true));
      }
      catch (Exception ex)
      {
        logger.Error(ex);
        throw ex;
      }
    }
    #endregion

    #region InitializeComponent
    /// <summary>
    /// Builds the layout: a tab control with Completo, Chat and Eventi pages, each holding one
    /// browser, above a bottom strip. The strip has a 25 px toolbar row and a 70 px input row, and
    /// the input box accepts at most 1024 characters.
    /// </summary>
    private void InitializeComponent()
    {
      System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(ChatPanel));
      this.tableLayoutPanel2 = new System.Windows.Forms.TableLayoutPanel();
      this.rtxtMessage = new System.Windows.Forms.RichTextBox();
      this.btnSendMessage = new System.Windows.Forms.Button();
      this.toolStrip1 = new System.Windows.Forms.ToolStrip();
      this.toolStripEmoticons = new System.Windows.Forms.ToolStripDropDownButton();
      this.toolStripSave = new System.Windows.Forms.ToolStripButton();
      this.toolStripAutoScroll = new System.Windows.Forms.ToolStripButton();
      this.toolStripClear = new System.Windows.Forms.ToolStripButton();
      this.webChat = new System.Windows.Forms.WebBrowser();
      this.TabChats = new System.Windows.Forms.TabControl();
      this.tabComplete = new System.Windows.Forms.TabPage();
      this.tabchat = new System.Windows.Forms.TabPage();
      this.tabEvent = new System.Windows.Forms.TabPage();
      this.webChatEvents = new System.Windows.Forms.WebBrowser();
      this.tableLayoutPanel3 = new System.Windows.Forms.TableLayoutPanel();
      this.webComplete = new System.Windows.Forms.WebBrowser();
      this.tableLayoutPanel2.SuspendLayout();
      this.toolStrip1.SuspendLayout();
      this.TabChats.SuspendLayout();
      this.tabComplete.SuspendLayout();
      this.tabchat.SuspendLayout();
      this.tabEvent.SuspendLayout();
      this.tableLayoutPanel3.SuspendLayout();
      this.SuspendLayout();
      // 
      // tableLayoutPanel2
      // 
      this.tableLayoutPanel2.ColumnCount = 2;
      this.tableLayoutPanel2.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
      this.tableLayoutPanel2.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
      this.tableLayoutPanel2.Controls.Add(this.rtxtMessage, 0, 0);
      this.tableLayoutPanel2.Controls.Add(this.btnSendMessage, 1, 0);
      this.tableLayoutPanel2.Dock = System.Windows.Forms.DockStyle.Fill;
      this.tableLayoutPanel2.Location = new System.Drawing.Point(0, 25);
      this.tableLayoutPanel2.Margin = new System.Windows.Forms.Padding(0);
      this.tableLayoutPanel2.Name = "tableLayoutPanel2";
      this.tableLayoutPanel2.RowCount = 1;
      this.tableLayoutPanel2.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
      this.tableLayoutPanel2.Size = new System.Drawing.Size(434, 75);
      this.tableLayoutPanel2.TabIndex = 0;
      // 
      // rtxtMessage
      // 
      this.rtxtMessage.Dock = System.Windows.Forms.DockStyle.Fill;
      this.rtxtMessage.Font = new System.Drawing.Font("Tahoma", 11.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
      this.rtxtMessage.Location = new System.Drawing.Point(3, 3);
      this.rtxtMessage.MaxLength = 1024;
      this.rtxtMessage.Name = "rtxtMessage";
      this.rtxtMessage.Size = new System.Drawing.Size(363, 69);
      this.rtxtMessage.TabIndex = 0;
      this.rtxtMessage.Text = "";
      // 
      // btnSendMessage
      // 
      this.btnSendMessage.Location = new System.Drawing.Point(372, 3);
      this.btnSendMessage.Name = "btnSendMessage";
      this.btnSendMessage.Size = new System.Drawing.Size(59, 64);
      this.btnSendMessage.TabIndex = 1;
      this.btnSendMessage.Text = "&Invia";
      this.btnSendMessage.UseVisualStyleBackColor = true;
      // 
      // toolStrip1
      // 
      this.toolStrip1.BackColor = System.Drawing.SystemColors.Control;
      this.toolStrip1.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden;
      this.toolStrip1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.toolStripEmoticons,
            this.toolStripSave,
            this.toolStripAutoScroll,
            this.toolStripClear});
      this.toolStrip1.Location = new System.Drawing.Point(0, 0);
      this.toolStrip1.Name = "toolStrip1";
      this.toolStrip1.RenderMode = System.Windows.Forms.ToolStripRenderMode.System;
      this.toolStrip1.Size = new System.Drawing.Size(434, 25);
      this.toolStrip1.TabIndex = 1;
      this.toolStrip1.Text = "toolStrip1";
      // 
      // toolStripEmoticons
      // 
      this.toolStripEmoticons.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
      this.toolStripEmoticons.Image = ((System.Drawing.Image)(resources.GetObject("toolStripEmoticons.Image")));
      this.toolStripEmoticons.ImageTransparentColor = System.Drawing.Color.Magenta;
      this.toolStripEmoticons.Name = "toolStripEmoticons";
      this.toolStripEmoticons.Size = new System.Drawing.Size(29, 22);
      this.toolStripEmoticons.Text = "Emoticons";
      this.toolStripEmoticons.ToolTipText = "Seleziona un\'emoticon";
      // 
      // toolStripSave
      // 
      this.toolStripSave.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
      this.toolStripSave.Image = ((System.Drawing.Image)(resources.GetObject("toolStripSave.Image")));
      this.toolStripSave.ImageTransparentColor = System.Drawing.Color.Magenta;
      this.toolStripSave.Name = "toolStripSave";
      this.toolStripSave.Size = new System.Drawing.Size(23, 22);
      this.toolStripSave.Text = "Salva conversazione";
      this.toolStripSave.Click += new System.EventHandler(this.toolStripSave_Click);
      // 
      // toolStripAutoScroll
      // 
      this.toolStripAutoScroll.Checked = true;
      this.toolStripAutoScroll.CheckOnClick = true;
      this.toolStripAutoScroll.CheckState = System.Windows.Forms.CheckState.Checked;
      this.toolStripAutoScroll.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
      this.toolStripAutoScroll.Image = global::Ixlarix.LorraNor.ClientApplication.Controls.Properties.Resources.Pushpin;
      this.toolStripAutoScroll.ImageTransparentColor = System.Drawing.Color.Magenta;
      this.toolStripAutoScroll.Name = "toolStripAutoScroll";
      this.toolStripAutoScroll.Size = new System.Drawing.Size(23, 22);
      this.toolStripAutoScroll.Text = "Abilita / Disabilita scorrimento automatico";
      this.toolStripAutoScroll.Click += new System.EventHandler(this.toolStripAutoScroll_Click);
      // 
      // toolStripClear
      // 
      this.toolStripClear.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
      this.toolStripClear.Image = ((System.Drawing.Image)(resources.GetObject("toolStripClear.Image")));
      this.toolStripClear.ImageTransparentColor = System.Drawing.Color.Magenta;
      this.toolStripClear.Name = "toolStripClear";
      this.toolStripClear.Size = new System.Drawing.Size(23, 22);
      this.toolStripClear.Text = "Cancella la chat";
      this.toolStripClear.Click += new System.EventHandler(this.toolStripClear_Click);
      // 
      // webChat
      // 
      this.webChat.AllowWebBrowserDrop = false;
      this.webChat.Dock = System.Windows.Forms.DockStyle.Fill;
      this.webChat.IsWebBrowserContextMenuEnabled = false;
      this.webChat.Location = new System.Drawing.Point(3, 3);
      this.webChat.MinimumSize = new System.Drawing.Size(20, 20);
      this.webChat.Name = "webChat";
      this.webChat.ScriptErrorsSuppressed = true;
      this.webChat.Size = new System.Drawing.Size(420, 232);
      this.webChat.TabIndex = 0;
      this.webChat.WebBrowserShortcutsEnabled = false;
      // 
      // TabChats
      // 
      this.TabChats.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
                  | System.Windows.Forms.AnchorStyles.Left)
                  | System.Windows.Forms.AnchorStyles.Right)));
      this.TabChats.Controls.Add(this.tabComplete);
      this.TabChats.Controls.Add(this.tabchat);
      this.TabChats.Controls.Add(this.tabEvent);
      this.TabChats.Location = new System.Drawing.Point(0, 0);
      this.TabChats.Name = "TabChats";
      this.TabChats.SelectedIndex = 0;
      this.TabChats.Size = new System.Drawing.Size(434, 264);
      this.TabChats.TabIndex = 1;
      // 
      // tabComplete
      // 
      this.tabComplete.Controls.Add(this.webComplete);
      this.tabComplete.Location = new System.Drawing.Point(4, 22);
      this.tabComplete.Name = "tabComplete";
      this.tabComplete.Padding = new System.Windows.Forms.Padding(3);
      this.tabComplete.Size = new System.Drawing.Size(426, 238);
      this.tabComplete.TabIndex = 2;
      this.tabComplete.Text = "Completo";
      this.tabComplete.UseVisualStyleBackColor = true;
      // 
      // tabchat
      // 
      this.tabchat.Controls.Add(this.webChat);
      this.tabchat.Location = new System.Drawing.Point(4, 22);
      this.tabchat.Name = "tabchat";
      this.tabchat.Padding = new System.Windows.Forms.Padding(3);
      this.tabchat.Size = new System.Drawing.Size(426, 238);
      this.tabchat.TabIndex = 0;
      this.tabchat.Text = "Chat";
      this.tabchat.UseVisualStyleBackColor = true;
      // 
      // tabEvent
      // 
      this.tabEvent.Controls.Add(this.webChatEvents);
      this.tabEvent.Location = new System.Drawing.Point(4, 22);
      this.tabEvent.Name = "tabEvent";
      this.tabEvent.Padding = new System.Windows.Forms.Padding(3);
      this.tabEvent.Size = new System.Drawing.Size(426, 238);
      this.tabEvent.TabIndex = 1;
      this.tabEvent.Text = "Eventi";
      this.tabEvent.UseVisualStyleBackColor = true;
      // 
      // webChatEvents
      // 
      this.webChatEvents.AllowWebBrowserDrop = false;
      this.webChatEvents.Dock = System.Windows.Forms.DockStyle.Fill;
      this.webChatEvents.IsWebBrowserContextMenuEnabled = false;
      this.webChatEvents.Location = new System.Drawing.Point(3, 3);
      this.webChatEvents.MinimumSize = new System.Drawing.Size(20, 20);
      this.webChatEvents.Name = "webChatEvents";
      this.webChatEvents.ScriptErrorsSuppressed = true;
      this.webChatEvents.Size = new System.Drawing.Size(420, 232);
      this.webChatEvents.TabIndex = 5;
      this.webChatEvents.WebBrowserShortcutsEnabled = false;
      // 
      // tableLayoutPanel3
      // 
      this.tableLayoutPanel3.ColumnCount = 1;
      this.tableLayoutPanel3.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
      this.tableLayoutPanel3.Controls.Add(this.tableLayoutPanel2, 0, 1);
      this.tableLayoutPanel3.Controls.Add(this.toolStrip1, 0, 0);
      this.tableLayoutPanel3.Dock = System.Windows.Forms.DockStyle.Bottom;
      this.tableLayoutPanel3.Location = new System.Drawing.Point(0, 267);
      this.tableLayoutPanel3.Name = "tableLayoutPanel3";
      this.tableLayoutPanel3.RowCount = 2;
      this.tableLayoutPanel3.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 25F));
      this.tableLayoutPanel3.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 70F));
      this.tableLayoutPanel3.Size = new System.Drawing.Size(434, 100);
      this.tableLayoutPanel3.TabIndex = 0;
      // 
      // webComplete
      // 
      this.webComplete.AllowWebBrowserDrop = false;
      this.webComplete.Dock = System.Windows.Forms.DockStyle.Fill;
      this.webComplete.IsWebBrowserContextMenuEnabled = false;
      this.webComplete.Location = new System.Drawing.Point(3, 3);
      this.webComplete.MinimumSize = new System.Drawing.Size(20, 20);
      this.webComplete.Name = "webComplete";
      this.webComplete.ScriptErrorsSuppressed = true;
      this.webComplete.Size = new System.Drawing.Size(420, 232);
      this.webComplete.TabIndex = 1;
      this.webComplete.WebBrowserShortcutsEnabled = false;
      // 
      // ChatPanel
      // 
      this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
      this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
      this.Controls.Add(this.tableLayoutPanel3);
      this.Controls.Add(this.TabChats);
      this.Name = "ChatPanel";
      this.Size = new System.Drawing.Size(434, 367);
      this.tableLayoutPanel2.ResumeLayout(false);
      this.toolStrip1.ResumeLayout(false);
      this.toolStrip1.PerformLayout();
      this.TabChats.ResumeLayout(false);
      this.tabComplete.ResumeLayout(false);
      this.tabchat.ResumeLayout(false);
      this.tabEvent.ResumeLayout(false);
      this.tableLayoutPanel3.ResumeLayout(false);
      this.tableLayoutPanel3.PerformLayout();
      this.ResumeLayout(false);

    }
    #endregion

    #region Protected methods

    protected override void Dispose(bool disposing)
    {
      // The anti-flood timer is disposed inside the same condition as the designer container.
      if (disposing && (components != null))
      {
        components.Dispose();
        antiFloodTimer.Dispose();
      }
      base.Dispose(disposing);
    }
    #endregion

    #region Public methods

    /// <summary>
    /// Adds an entry to the Completo document and re-renders that tab. System messages are escaped
    /// and emoticon-tagged here, but chat messages are inserted as raw markup, so callers must pass
    /// well-formed XML such as ParseForEmoticons output. If InnerXml throws, the exception is
    /// logged and the entry is never appended.
    /// </summary>
    public void AppendCompleteMessage(String senderUsername, String message, Boolean isSystemMessage)
    {
      try
      {
        if (isSystemMessage)
        {
          XmlElement newMessage = document.CreateElement("systemmessage");
          XmlAttribute timestampAttribute = document.CreateAttribute("timestamp");
          // Local time as HH:mm:ss, for example 14:05:09; no date is stored.
          timestampAttribute.Value = DateTime.Now.ToString("HH:mm:ss");
          newMessage.InnerXml = ParseForEmoticons((message));
          newMessage.Attributes.Append(timestampAttribute);

          rootNode.AppendChild(newMessage);            
        }
        else
        {
          XmlElement newMessage = document.CreateElement("chatmessage");
          XmlAttribute timestampAttribute = document.CreateAttribute("timestamp");
          timestampAttribute.Value = DateTime.Now.ToString("HH:mm:ss");

          XmlAttribute userAttribute = document.CreateAttribute("user");
          userAttribute.Value = senderUsername;

          newMessage.Attributes.Append(userAttribute);
          newMessage.Attributes.Append(timestampAttribute);

          newMessage.InnerXml = message;

          rootNode.AppendChild(newMessage);
        }

        UpdateCompletePanel();
      }
      catch (Exception exc)
      {
        logger.Error(exc);
      }

    }

    /// <summary>
    /// Inserisce un messaggio di sistema nella chat
    /// </summary>
    /// <param name="message">Il messaggio di sistema da visualizzare</param>
    public void AppendSystemMessage(String message)
    {
      try
      {
        // The event goes into the Eventi document first. AppendCompleteMessage then adds a second,
        // separately escaped copy to the Completo document.
        XmlElement newEvent = documentEvent.CreateElement("systemmessage");
        XmlAttribute timestampAttribute = documentEvent.CreateAttribute("timestamp");
        timestampAttribute.Value = DateTime.Now.ToString("HH:mm:ss");
        newEvent.InnerXml = ParseForEmoticons((message));
        newEvent.Attributes.Append(timestampAttribute);

        rootEventNode.AppendChild(newEvent);          

        UpdateChatEventsPanel();
        AppendCompleteMessage("", message, true);
      }
      catch (Exception exc)
      {
        logger.Error(exc);
      }
    }

    public void AppendSponsorMessage(String filename, String description, String websiteLink)
    {
      try
      {
        // Sponsor entries carry only attributes, with no text or timestamp. A separate element is
        // built for each document because a node created by one XmlDocument cannot be appended to
        // another.
        XmlElement newEvent = documentChat.CreateElement("sponsor");
        XmlAttribute filenameAttribute = documentChat.CreateAttribute("filename");
        filenameAttribute.Value = filename;
        newEvent.Attributes.Append(filenameAttribute);

        XmlAttribute descriptionAttribute = documentChat.CreateAttribute("description");
        descriptionAttribute.Value = description;
        newEvent.Attributes.Append(descriptionAttribute);

        XmlAttribute linkAttribute = documentChat.CreateAttribute("websiteLink");
        linkAttribute.Value = websiteLink;
        newEvent.Attributes.Append(linkAttribute);

        rootChatNode.AppendChild(newEvent);          

        UpdateChatPanel();

        // The same attributes are rebuilt with document as owner for the Completo tab. The Eventi
        // tab never receives sponsor entries.
        newEvent = document.CreateElement("sponsor");
        filenameAttribute = document.CreateAttribute("filename");
        filenameAttribute.Value = filename;
        newEvent.Attributes.Append(filenameAttribute);

        descriptionAttribute = document.CreateAttribute("description");
        descriptionAttribute.Value = description;
        newEvent.Attributes.Append(descriptionAttribute);

        linkAttribute = document.CreateAttribute("websiteLink");
        linkAttribute.Value = websiteLink;
        newEvent.Attributes.Append(linkAttribute);

        rootNode.AppendChild(newEvent);          

        UpdateCompletePanel();
      }
      catch (Exception exc)
      {
        logger.Error(exc);
      }

    }

    /// <summary>
    /// Inserisce un messaggio di sistema nella chat
    /// </summary>
    /// <param name="message">Il messaggio di sistema da visualizzare</param>
    public void AppendTrillMessage(String message)
    {
      try
      {
        // The message is escaped and tagged once per document, and each tab is re-rendered right
        // after its own append. Timestamps are taken separately, so they can differ if a second
        // boundary passes in between.
        XmlElement newEvent = document.CreateElement("systemmessage");
        XmlAttribute timestampAttribute = document.CreateAttribute("timestamp");
        timestampAttribute.Value = DateTime.Now.ToString("HH:mm:ss");
        newEvent.InnerXml = ParseForEmoticons((message));
        newEvent.Attributes.Append(timestampAttribute);

        rootNode.AppendChild(newEvent);          
        UpdateCompletePanel();

        // ------ Eventi ------
          

        newEvent = documentEvent.CreateElement("systemmessage");
        timestampAttribute = documentEvent.CreateAttribute("timestamp");
        timestampAttribute.Value = DateTime.Now.ToString("HH:mm:ss");
        newEvent.InnerXml = ParseForEmoticons((message));
        newEvent.Attributes.Append(timestampAttribute);

        rootEventNode.AppendChild(newEvent);          
        
        UpdateChatEventsPanel();

        // ------  Chat ------

        newEvent = documentChat.CreateElement("systemmessage");
        timestampAttribute = documentChat.CreateAttribute("timestamp");
        timestampAttribute.Value = DateTime.Now.ToString("HH:mm:ss");
        newEvent.InnerXml = ParseForEmoticons((message));
        newEvent.Attributes.Append(timestampAttribute);

        rootChatNode.AppendChild(newEvent);          

        UpdateChatPanel();
      }
      catch (Exception exc)
      {
        logger.Error(exc);
      }
    }


    /// <summary>
    /// Inserisce un nuovo messaggio nella chat
    /// </summary>
    /// <param name="senderUsername">Lo username dell'utente che invia il messaggio</param>
    /// <param name="message">Il messaggio da visualizzare</param>
    public void AppendUserMessage(String senderUsername, String message)
    {
      try
      {
          // Rimuove le emoticon se disabilitate
        if (!EmoticonsEnabled())
        {
          // With emoticons off, emo tags are unwrapped back to their id text, so <emo id=":)" />
          // becomes :). The stripped text is what reaches both documents.
          message = message.Replace("<emo id=\"", "").Replace("\" />", "");
        }

        XmlElement newMessage = documentChat.CreateElement("chatmessage");
        XmlAttribute timestampAttribute = documentChat.CreateAttribute("timestamp");
        timestampAttribute.Value = DateTime.Now.ToString("HH:mm:ss");

        XmlAttribute userAttribute = documentChat.CreateAttribute("user");
        userAttribute.Value = senderUsername;

        newMessage.Attributes.Append(userAttribute);
        newMessage.Attributes.Append(timestampAttribute);

        // Raw markup is expected here, as in AppendCompleteMessage. A parse failure is logged
        // before anything is appended, so neither tab changes.
        newMessage.InnerXml = message;

        rootChatNode.AppendChild(newMessage);          

        UpdateChatPanel();

        AppendCompleteMessage(senderUsername, message, false);
      }
      catch (Exception exc)
      {
        logger.Error(exc);
      }
    }

    /// <summary>
    /// Resetta il pannello di chat
    /// </summary>
    public void Clear()
    {
      try
      {
        // Each of the three blocks empties one document's root and resets its browser to the blank
        // page. Each block has its own try, so a failure in one still lets the others run. When
        // called off the UI thread, a block re-invokes the whole Clear there.
        if (webChat != null)
        {
          if (webChat.InvokeRequired)
          {
            ClearCallback clearCallback = new ClearCallback(Clear);
            this.Invoke(clearCallback);
          }
          else
          {
            // RemoveAll drops the root's children and attributes, so later appends start a fresh
            // history.
            rootChatNode.RemoveAll();

            if ((webChat != null) &&
                (rtxtMessage != null))
            {
              webChat.DocumentText = BaseHtmlDocument;
              rtxtMessage.Text = String.Empty;
            }
          }
        }
      }
      catch (Exception exc)
      {
        logger.Error(exc);
      }

      try
      {
        if (webChatEvents != null)
        {
          if (webChatEvents.InvokeRequired)
          {
            ClearCallback clearCallback = new ClearCallback(Clear);
            this.Invoke(clearCallback);
          }
          else
          {
            rootEventNode.RemoveAll();

            if ((webChatEvents != null) &&
                (rtxtMessage != null))
            {
              webChatEvents.DocumentText = BaseHtmlDocument;
              rtxtMessage.Text = String.Empty;
            }
          }
        }
      }
      catch (Exception exc)
      {
        logger.Error(exc);
      }

      try
      {
        if (webComplete != null)
        {
          if (webComplete.InvokeRequired)
          {
            ClearCallback clearCallback = new ClearCallback(Clear);
            this.Invoke(clearCallback);
          }
          else
          {
            // This also empties the history that SaveConversation exports.
            rootNode.RemoveAll();

            if ((webComplete != null) &&
                (rtxtMessage != null))
            {
              webComplete.DocumentText = BaseHtmlDocument;
              rtxtMessage.Text = String.Empty;
            }
          }
        }
      }
      catch (Exception exc)
      {
        logger.Error(exc);
      }
    }


    /// <summary>
    /// Salva l'history del client su file
    /// </summary>
    public void SaveConversation(String fileName)
    {
      StreamWriter outFile = new StreamWriter(fileName);
      XsltArgumentList xslArgs = new XsltArgumentList();
      xslArgs.AddParam("emoticonsFolder", String.Empty, "http://www.cardgame-portal.example/images/emoticons/");

      transformer.Transform(document, xslArgs, outFile);

      outFile.Flush();
      outFile.Close();
    }

    /// <summary>
    /// Same export with a header parameter. excludeChat is passed as the string true only when
    /// requested; otherwise it is not passed at all, and the stylesheet's own default applies.
    /// </summary>
    public void SaveConversation(String fileName, string header, Boolean excludeChat)
    {
      StreamWriter outFile = new StreamWriter(fileName);
      XsltArgumentList xslArgs = new XsltArgumentList();
      xslArgs.AddParam("emoticonsFolder", String.Empty, "http://www.cardgame-portal.example/images/emoticons/");
      xslArgs.AddParam("header", String.Empty, header);

      if (excludeChat)
      {
        xslArgs.AddParam("excludeChat", String.Empty, "true");
      }

      transformer.Transform(document, xslArgs, outFile);
      outFile.Flush();
      outFile.Close();
    }

    #endregion

    #region Protected events, overrides and delegates

    /// <summary>
    /// Raised with the escaped, emoticon-tagged text of an outgoing message. OnSendMessage does not
    /// append that text to any tab itself.
    /// </summary>
    public event ChatPanelEventHandler MessageSent;
    protected virtual void OnMessageSent(ChatPanelEventArgs e)
    {
      if (MessageSent != null)
      {
        MessageSent(this, e);
      }
    }

    /// <summary>
    /// Raised by the save toolbar button; this panel writes no file on that click.
    /// </summary>
    public event EventHandler SavingConversation;
    protected virtual void OnSavingConversation(EventArgs e)
    {
      if (SavingConversation != null)
      {
        SavingConversation(this, e);
      }
    }

    #endregion

    #region Private event handlers
    /// <summary>
    /// Outgoing text is trimmed, thinned out by AntiFloodText, then escaped and tagged by
    /// ParseForEmoticons before MessageSent is raised. Nothing is sent when the result is empty or
    /// a cooldown is running. With anti-flood on, a send disables the button and locks sending
    /// until the timer ticks.
    /// </summary>
    private void OnSendMessage(object sender, EventArgs e)
    {
      string messageText = rtxtMessage.Text.Trim();
      messageText = AntiFloodText(messageText);

      if ((messageText.Length > 0) && canSendMessage)
      {
        string editedMessage;
        editedMessage = ParseForEmoticons(messageText);
        ChatPanelEventArgs args = new ChatPanelEventArgs(editedMessage);
        OnMessageSent(args);

        rtxtMessage.Text = String.Empty;
        rtxtMessage.Focus();

        if (AntiFloodEnabled)
        {
          canSendMessage = false;
          btnSendMessage.Enabled = false;
          antiFloodTimer.Enabled = true;
        }
      }
    }

    /// <summary>
    /// Enter sends and is marked handled, so no line break is inserted. During a cooldown the key
    /// is not intercepted and reaches the box as a normal keystroke.
    /// </summary>
    private void OnKeyPress(object sender, KeyPressEventArgs e)
    {
      if ((e.KeyChar == '\r') && canSendMessage)
      {
        e.Handled = true;
        OnSendMessage(this, EventArgs.Empty);
      }
    }

    private Boolean emoticonsEnabled = true;

    /// <summary>
    /// Reads the registry on each call and refreshes the cached field, so a change applies from the
    /// next incoming message.
    /// </summary>
    private Boolean EmoticonsEnabled()
    {
      String emoticonRegistryPath = @"Software\LorraNor.it\LorraNor\General\Emoticons";
      emoticonsEnabled = Convert.ToBoolean(Microsoft.Win32.Registry.CurrentUser.GetValue(emoticonRegistryPath, true));

      return emoticonsEnabled;
    }

    /// <summary>
    /// Builds an alternation of every table key with regex metacharacters escaped. The | character
    /// is escaped inside each key before the keys are joined with |, so the separators stay
    /// unescaped; the other characters are escaped afterwards over the joined string. For example,
    /// the keys :) and :| give :\)|:\| once the leading separator is dropped.
    /// </summary>
    private String CreateRegexEmoticonString()
    {
      int lowerBound = EmoticonsConversionTable.GetLowerBound(0);
      int upperBound = EmoticonsConversionTable.GetUpperBound(0);

      string result = "";
      for (int x = lowerBound; x <= upperBound; x++)
      {
        result += "|" + EmoticonsConversionTable[x, 0].Replace("|", "\\|");
      }

      result = result.Replace("^", "\\^");
      result = result.Replace("$", "\\$");
      result = result.Replace(".", "\\.");
      result = result.Replace("*", "\\*");
      result = result.Replace("+", "\\+");
      result = result.Replace("?", "\\?");
      result = result.Replace("@", "\\@");
      result = result.Replace("(", "\\(");
      result = result.Replace(")", "\\)");
      result = result.Replace("-", "\\-");

      return '@' + result.Substring(1) + '@';
    }


    /// <summary>
    /// Caps emoticons in outgoing text at three. With four or more matches, the fourth and later
    /// ones are cut out and each of the first three gets a space inserted before it. Matches are
    /// walked from last to first, so edits never shift the positions of matches not yet handled.
    /// For :):):):) the last match is removed and the result is ' :) :) :)', with a leading space
    /// the earlier Trim no longer sees. Fewer than four matches leave the text unchanged.
    /// </summary>
    private String AntiFloodText(String StrMsg)
    {
      string testoNuovo = StrMsg;
      MatchCollection myMatches = reEmoticons.Matches(testoNuovo);

      if (myMatches.Count >= 4)
      {
        for (int i = myMatches.Count - 1; i >= 0; i--)
        {
          Match myMatch = myMatches[i];

          if (i > 2)
          {
            if (myMatch.Index + myMatch.Length >= testoNuovo.Length)
            {
              testoNuovo = testoNuovo.Substring(0, myMatch.Index);
            }
            else
            {
              testoNuovo = testoNuovo.Substring(0, myMatch.Index) + testoNuovo.Substring(myMatch.Index + myMatch.Length);
            }
          }
          else // emoticon da non rimuovere dal testo
          {
            if (myMatch.Index + myMatch.Length >= testoNuovo.Length)
            {
              testoNuovo = testoNuovo.Substring(0, myMatch.Index) + " " + myMatch.Value;
            }
            else
            {
              testoNuovo = testoNuovo.Substring(0, myMatch.Index) + " " + testoNuovo.Substring(myMatch.Index);
            }
          }

        }
      }

      return testoNuovo;
    }

    /// <summary>
    /// Keeps the send button in step with the box: enabled only for non-blank text outside a
    /// cooldown. The timer tick does not touch the button, so after a cooldown it is re-enabled by
    /// the next text change.
    /// </summary>
    private void OnTextChanged(object sender, EventArgs e)
    {
      string messageText = rtxtMessage.Text.Trim();

      if ((messageText.Length > 0) && canSendMessage)
      {
        btnSendMessage.Enabled = true;
      }
      else
      {
        btnSendMessage.Enabled = false;
      }
    }

    private void toolStripSave_Click(object sender, EventArgs e)
    {
      OnSavingConversation(EventArgs.Empty);
    }

    /// <summary>
    /// Ends the cooldown. The timer is stopped, so it fires once per send.
    /// </summary>
    private void OnAntiFloodTimer(object sender, EventArgs e)
    {
      canSendMessage = true;
      antiFloodTimer.Enabled = false;
    }

    /// <summary>
    /// Runs after each re-render of the Chat tab. With auto-scroll on, it scrolls to the element
    /// with id bottom if the stylesheet output has one; otherwise it returns to the offset saved
    /// before the page was replaced.
    /// </summary>
    private void OnDocumentCompleted(object sender, WebBrowserDocumentCompletedEventArgs e)
    {
      if (autoScrollEnabled)
      {
        HtmlElement bottomMarker = webChat.Document.GetElementById("bottom");

        if (bottomMarker != null)
        {
          bottomMarker.ScrollIntoView(true);
        }
      }
      else
      {
        webChat.Document.Window.ScrollTo(0, currentScrollPosition);
      }
    }

    /// <summary>
    /// Same scroll rule for the Eventi tab, using its own saved offset.
    /// </summary>
    private void OnEventCompleted(object sender, WebBrowserDocumentCompletedEventArgs e)
    {
      if (autoScrollEnabled)
      {
        HtmlElement bottomMarker = webChatEvents.Document.GetElementById("bottom");

        if (bottomMarker != null)
        {
          bottomMarker.ScrollIntoView(true);
        }
      }
      else
      {
        webChatEvents.Document.Window.ScrollTo(0, currentScrollPositionEvent);
      }
    }

    /// <summary>
    /// Same scroll rule for the Completo tab, using its own saved offset.
    /// </summary>
    private void OnChatCompleteCompleted(object sender, WebBrowserDocumentCompletedEventArgs e)
    {
      if (autoScrollEnabled)
      {
        HtmlElement bottomMarker = webComplete.Document.GetElementById("bottom");

        if (bottomMarker != null)
        {
          bottomMarker.ScrollIntoView(true);
        }
      }
      else
      {
        webComplete.Document.Window.ScrollTo(0, currentScrollPositionComplete);
      }
    }

    private void OnEmoticonSelected(object sender, EmoticonSelectedEventArgs e)
    {

      // Appends the picked text at the end of the box and puts the caret after it. The text is
      // turned into a tag only when the message is sent.
      rtxtMessage.Text += e.SelectedEmoticon;
      rtxtMessage.SelectionStart = rtxtMessage.Text.Length;
      rtxtMessage.SelectionLength = 0;
      rtxtMessage.Focus();
      toolStripEmoticons.DropDown.Close(ToolStripDropDownCloseReason.ItemClicked);
    }

    /// <summary>
    /// Re-renders the Chat tab from the whole documentChat. If the browser handle does not exist
    /// yet nothing is drawn, and the entry appears on the next render. Off the UI thread, the
    /// method re-invokes itself there and returns.
    /// </summary>
    private void UpdateChatPanel()
    {
      if (webChat != null)
      {
        if (webChat.Created)
        {
          if (webChat.InvokeRequired)
          {
            UpdateChatPanelCallback callback = new UpdateChatPanelCallback(UpdateChatPanel);
            this.Invoke(callback);
            return;
          }

          if ((webChat != null) && (webChat.Created))
          {
            // Every render transforms the entire history, so its cost grows with the number of
            // entries.
            StringBuilder resultDocument = new StringBuilder();
            StringWriter outFile = new StringWriter(resultDocument);
            XsltArgumentList xslArgs = new XsltArgumentList();
            xslArgs.AddParam("emoticonsFolder", String.Empty, emoticonsFolder);
            xslArgs.AddParam("fontName", String.Empty, fontName);
            xslArgs.AddParam("fontColor", String.Empty, fontColor);
            xslArgs.AddParam("fontSize", String.Empty, fontSize);
            xslArgs.AddParam("backgroundImageTag", String.Empty, backgroundImageTag);

            transformer.Transform(documentChat, xslArgs, outFile);
            outFile.Flush();
            outFile.Close();

            // ScrollTop must be read before DocumentText is replaced, because the new page starts
            // at the top. OnDocumentCompleted then restores the saved value.
            if (!autoScrollEnabled)
            {
              currentScrollPosition = webChat.Document.Body.ScrollTop;
            }

            webChat.DocumentText = resultDocument.ToString();

            // Focus returns to the input box only when the parent already holds focus, so a
            // background update does not pull focus from another window.
            if (this.Parent.ContainsFocus)
            {
              rtxtMessage.Focus();
            }
          }
        }
      }
    }

    /// <summary>
    /// Same steps as UpdateChatPanel for the Eventi tab, using documentEvent and its own saved
    /// offset.
    /// </summary>
    private void UpdateChatEventsPanel()
    {
      if (webChatEvents != null)
      {
        if (webChatEvents.Created)
        {
          if (webChatEvents.InvokeRequired)
          {
            UpdateChatPanelCallback callback = new UpdateChatPanelCallback(UpdateChatEventsPanel);
            this.Invoke(callback);
            return;
          }

          if ((webChatEvents != null) && (webChatEvents.Created))
          {
            StringBuilder resultDocument = new StringBuilder();
            StringWriter outFile = new StringWriter(resultDocument);
            XsltArgumentList xslArgs = new XsltArgumentList();
            xslArgs.AddParam("emoticonsFolder", String.Empty, emoticonsFolder);
            xslArgs.AddParam("fontName", String.Empty, fontName);
            xslArgs.AddParam("fontColor", String.Empty, fontColor);
            xslArgs.AddParam("fontSize", String.Empty, fontSize);
            xslArgs.AddParam("backgroundImageTag", String.Empty, backgroundImageTag);

            transformer.Transform(documentEvent, xslArgs, outFile);
            outFile.Flush();
            outFile.Close();

            if (!autoScrollEnabled)
            {
              currentScrollPositionEvent = webChatEvents.Document.Body.ScrollTop;
            }

            webChatEvents.DocumentText = resultDocument.ToString();

            if (this.Parent.ContainsFocus)
            {
              rtxtMessage.Focus();
            }
          }
        }
      }
    }

    /// <summary>
    /// Same steps as UpdateChatPanel for the Completo tab, using document and its own saved offset.
    /// </summary>
    private void UpdateCompletePanel()
    {
      if (webComplete != null)
      {
        if (webComplete.Created)
        {
          if (webComplete.InvokeRequired)
          {
            UpdateChatPanelCallback callback = new UpdateChatPanelCallback(UpdateCompletePanel);
            this.Invoke(callback);
            return;
          }

          if ((webComplete != null) && (webComplete.Created))
          {
            StringBuilder resultDocument = new StringBuilder();
            StringWriter outFile = new StringWriter(resultDocument);
            XsltArgumentList xslArgs = new XsltArgumentList();
            xslArgs.AddParam("emoticonsFolder", String.Empty, emoticonsFolder);
            xslArgs.AddParam("fontName", String.Empty, fontName);
            xslArgs.AddParam("fontColor", String.Empty, fontColor);
            xslArgs.AddParam("fontSize", String.Empty, fontSize);
            xslArgs.AddParam("backgroundImageTag", String.Empty, backgroundImageTag);

            transformer.Transform(document, xslArgs, outFile);
            outFile.Flush();
            outFile.Close();

            if (!autoScrollEnabled)
            {
              currentScrollPositionComplete = webComplete.Document.Body.ScrollTop;
            }

            webComplete.DocumentText = resultDocument.ToString();

            if (this.Parent.ContainsFocus)
            {
              rtxtMessage.Focus();
            }
          }
        }
      }
    }

    /// <summary>
    /// Turns plain text into markup for a message element. It escapes &amp; first, so the entities
    /// added for &lt; and &gt; are not escaped twice; it then wraps URLs in link tags and replaces
    /// each table key with an emo tag. Example: a&lt;b :) becomes a&amp;lt;b &lt;emo id=":)" /&gt;.
    /// </summary>
    private String ParseForEmoticons(String originalMessage)
    {
      string modifiedMessage = originalMessage.Replace("&", "&amp;");
      modifiedMessage = modifiedMessage.Replace("<", "&lt;");
      modifiedMessage = modifiedMessage.Replace(">", "&gt;");

      modifiedMessage = ParseForUrls(modifiedMessage);

      int lowerBound = EmoticonsConversionTable.GetLowerBound(0);
      int upperBound = EmoticonsConversionTable.GetUpperBound(0);

      for (int i = lowerBound; i <= upperBound; i++)
      {
        string emoticon = EmoticonsConversionTable[i, 0];
        string emoticonTag = String.Format("<emo id=\"{0}\" />", EmoticonsConversionTable[i, 1]);

        modifiedMessage = modifiedMessage.Replace(emoticon, emoticonTag);
      }

      return modifiedMessage;
    }


    private String ParseForUrls(String originalMessage)
    {
      string modifiedMessage = originalMessage;

      Regex re = new Regex(@"(?<url>((\w+://)|(www\.))[^ ]+)", RegexOptions.Compiled | RegexOptions.IgnoreCase);

      modifiedMessage = re.Replace(originalMessage, "<link url=\"${url}\" />");

      return modifiedMessage;
    }



    private void toolStripAutoScroll_Click(object sender, EventArgs e)
    {
      // Flips auto-scroll and relabels the button; its checked state toggles by itself through
      // CheckOnClick. The change takes effect from the next re-render.
      autoScrollEnabled = !autoScrollEnabled;
      if (autoScrollEnabled)
      {
        toolStripAutoScroll.ToolTipText = "Disabilita scorrimento automatico";
        toolStripAutoScroll.Text = "Disabilita scorrimento automatico";
      }
      else
      {
        toolStripAutoScroll.ToolTipText = "Abilita scorrimento automatico";
        toolStripAutoScroll.Text = "Abilita scorrimento automatico";
      }
    }

    private void toolStripClear_Click(object sender, EventArgs e)
    {
      // Empties all three tabs, their documents and the input box.
      Clear();
    }


    #endregion
  }
}
