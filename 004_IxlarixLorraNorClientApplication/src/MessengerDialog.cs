using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using log4net;

using Ixlarix.GameManagement;
using Ixlarix.GameManagement.Client;
using Ixlarix.LorraNor.ClientApplication;
using Ixlarix.LorraNor.ClientApplication.Controls;

namespace Ixlarix.LorraNor.ClientApplication
{
	/// <summary>
	/// Descrizione di riepilogo per MessengerDialog.
	/// </summary>
	public class MessengerDialog : System.Windows.Forms.Form
	{
		// members
		private ClientPlayer destinationPlayer;
		private Ixlarix.GameManagement.Client.ClientPlayer ownerPlayer;
		private Guid userMessageGuid;
		private System.ComponentModel.IContainer components;
		private Ixlarix.LorraNor.ClientApplication.Controls.ChatPanel cpMessenger;

        // properties
        public Guid UserMessageGuid { get { return userMessageGuid; } }

        #region .Ctor & Disposer
        public MessengerDialog(Guid userMessageGuid,ClientPlayer ownerPlayer)
		{
			InitializeComponent();
			this.userMessageGuid = userMessageGuid;
			this.ownerPlayer = ownerPlayer;
			// The id must resolve to a ClientPlayer. Otherwise the cast or the Username read below
			// throws, and the dialog is never built.
			destinationPlayer = (ClientPlayer)LorraNorMainWnd.rootChannel.GetPlayerById(userMessageGuid);
			this.Text = destinationPlayer.Username + " - LorraNor Messenger";

			// registra l'handler per l'evento di chiusura della form
			this.FormClosing += new FormClosingEventHandler(MessengerDialog_FormClosing);
			
			// associa l'handler per il messaggio inviato dal controllo di chat interno
			// che si occuperà di inviare il messaggio provvedendo alla sua eventuale codifica.
			cpMessenger.MessageSent += new ChatPanelEventHandler(OnMainChatMessageSent);

			// associa l'handler per l'evento di salvataggio della conversazione
			cpMessenger.SavingConversation += new EventHandler(OnSaveConversation);

			// abilita l'antiflood
			cpMessenger.AntiFloodEnabled = true;
			// The designer leaves antiflood disabled, so it is switched on here after
			// InitializeComponent.
			cpMessenger.AntiFloodTiming = 1000;

			// registra l'handler per l'evento message received
			ownerPlayer.UserPrivateMessageReceived += new ChatMessageHandler(ownerPlayer_UserPrivateMessageReceived);

            // registra evento di player disconnesso
			LorraNorMainWnd.rootChannel.PlayerDisconnected += new PlayerEventHandler(OnPlayerDisconnected);

            // registra evento di player connesso
            LorraNorMainWnd.rootChannel.PlayerConnected += new PlayerEventHandler(OnPlayerConnected);
		}
		#endregion

		#region main chat
		// evento giocatore disconnesso
		private void OnPlayerDisconnected(object sender, PlayerEventArgs e)
		{
			// handle the message
			if (e.UserId == userMessageGuid)
			{
				// Channel events cover every player, so only the partner's own disconnection is
				// reported.
				cpMessenger.AppendSystemMessage(destinationPlayer.Username + " è offline");
			}
		}

		// evento player connesso
		private void OnPlayerConnected(object sender, PlayerEventArgs e)
		{
			// handle the message
			if (e.UserId == userMessageGuid)
			{
				cpMessenger.AppendSystemMessage(destinationPlayer.Username + " è online");
			}
		}

		// metodo esterno per l'aggiunta di un messaggio alla finestra del messaggio privato
		public void MessageReceived(string message)
		{
			// Reuses the same path as messages raised by ownerPlayer, so the thread marshalling
			// and the sender filter apply here too.
			ownerPlayer_UserPrivateMessageReceived(this, new ChatMessageEventArgs(destinationPlayer.PlayerId,destinationPlayer.Username,message));
			// Lets pending window messages, such as painting, run before the panel is refreshed.
			Application.DoEvents();
			cpMessenger.Refresh();
		}

		// evento per la ricezione del messaggio
		private void ownerPlayer_UserPrivateMessageReceived(object sender, Ixlarix.GameManagement.ChatMessageEventArgs e)
		{
			// invoke the command
			HandleUserPrivateMessageReceived(e);
		}

		// delegato per l'invocazione del comando sul main thread
		delegate void HandleUserPrivateMessageReceivedCallback(Ixlarix.GameManagement.ChatMessageEventArgs e);
		private void HandleUserPrivateMessageReceived(Ixlarix.GameManagement.ChatMessageEventArgs e)
		{
			if (this.InvokeRequired)
			{
				// Player events can arrive off the UI thread. Invoke re-enters this method on the
				// UI thread and blocks the raising thread until the message is appended.
				this.Invoke(new HandleUserPrivateMessageReceivedCallback(HandleUserPrivateMessageReceived),new object[] { e });
				return;
			}

			// handle the message
			if (e.UserId == userMessageGuid)
			{
				// The owner's event fires for private messages from every player, and each dialog
				// shows only those from its own partner.
				cpMessenger.AppendUserMessage(e.Username,e.Message);
				cpMessenger.Refresh();
			}
		}

		// questo evento viene eseguito ogni volta che l'utente prova a salvare la conversazione
		private void OnSaveConversation(object sender, EventArgs e)
		{
			try
			{
				ChatPanel chatPanel = (ChatPanel)sender;
		
				// create the save dialog
				SaveFileDialog dialog = new SaveFileDialog();
				dialog.DefaultExt = ".html";
				dialog.Filter = "pagina web (*.html)|*.html";
				dialog.FilterIndex = 0;

				// show the dialog
				if(dialog.ShowDialog(this) == DialogResult.OK)
				{
					string conversationPath = dialog.FileName;
					chatPanel.SaveConversation(conversationPath);
				}
			}
			catch(Exception)
			{
				// Any failure while the dialog is shown or the file is written ends here instead
				// of propagating to the chat panel.
				MessageBox.Show("Si è verificato un problema durante il salvataggio della conversazione.","LorraNor",MessageBoxButtons.OK,MessageBoxIcon.Warning);
			}
		}

		// this is the MessageSent event handler
		private void OnMainChatMessageSent(object sender, ChatPanelEventArgs e)
		{
			try
			{
				// invia la sequenza di messaggi
				destinationPlayer.SendUserPrivateMessage(e.MessageBody);
				
				// add user message
				cpMessenger.AppendUserMessage(ownerPlayer.Username,e.MessageBody);
			}
			catch(Exception)
			{
				MessageBox.Show("Si è verificato un problema durante l'invio del messaggio.","LorraNor",MessageBoxButtons.OK,MessageBoxIcon.Warning);
			}
		}
		#endregion

		#region handler

		/// <summary>
		/// Intercetta l'evento di chiusura della form di messaggistica
		/// </summary>
		/// <param name="sender">The object which fires the event.</param>
		/// <param name="e">The event data.</param>
		private void MessengerDialog_FormClosing(object sender, System.EventArgs e)
		{
			// Takes the partner's id out of the main window's list of open chats when this dialog
			// closes.
			if (LorraNorMainWnd.chatPlayers.Contains(userMessageGuid))
			{
				LorraNorMainWnd.chatPlayers.Remove(userMessageGuid);	
			}

			// rimuove gli handler registrati su player e canale
			ownerPlayer.UserPrivateMessageReceived -= new ChatMessageHandler(ownerPlayer_UserPrivateMessageReceived);
			// dopo una disconnessione il canale non c'è più
			if (LorraNorMainWnd.rootChannel != null)
			{
				LorraNorMainWnd.rootChannel.PlayerDisconnected -= new PlayerEventHandler(OnPlayerDisconnected);
				LorraNorMainWnd.rootChannel.PlayerConnected -= new PlayerEventHandler(OnPlayerConnected);
			}
		}
		#endregion

		#region Pulizia delle risorse
		/// <summary>
		/// Pulire le risorse in uso.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if (components != null) 
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}
		#endregion

		#region Codice generato da Progettazione Windows Form
		/// <summary>
		/// Metodo necessario per il supporto della finestra di progettazione. Non modificare
		/// il contenuto del metodo con l'editor di codice.
		/// </summary>
		private void InitializeComponent()
		{
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(MessengerDialog));
			this.cpMessenger = new Ixlarix.LorraNor.ClientApplication.Controls.ChatPanel();
			this.SuspendLayout();
			// 
			// cpMessenger
			// 
			this.cpMessenger.AntiFloodEnabled = false;
			this.cpMessenger.AntiFloodTiming = 1000;
			this.cpMessenger.Dock = System.Windows.Forms.DockStyle.Fill;
			this.cpMessenger.Location = new System.Drawing.Point(0, 0);
			this.cpMessenger.Name = "cpMessenger";
			this.cpMessenger.Size = new System.Drawing.Size(401, 301);
			this.cpMessenger.TabIndex = 0;
			// 
			// MessengerDialog
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.ClientSize = new System.Drawing.Size(401, 301);
			this.Controls.Add(this.cpMessenger);
			this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
			this.Name = "MessengerDialog";
			this.Text = "LorraNor Messenger";
			this.ResumeLayout(false);

		}
		#endregion
	}
}
