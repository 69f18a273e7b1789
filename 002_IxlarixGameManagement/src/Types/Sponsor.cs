/*
 * A sponsor record that round-trips through one self-closing element string. Serialize writes the
 * two numbers as they are and the four text fields escaped. Deserialize reads the same shape back
 * with a regex, so an object can rebuild its own output. Escaping and unescaping are exact
 * mirrors: for example, "A&<B" becomes "A&amp;&lt;B" and returns unchanged.
 */
namespace Ixlarix.GameManagement.Types
{
	using System;
	using System.Text.RegularExpressions;

	/// <summary>
	/// Descrizione di riepilogo per Sponsor.
	/// </summary>
	public class Sponsor
	{
		private int sponsorID;
		private int ordine;
		private string nome;
		private string imagePath;
		private string websiteLink;
		private string descrizione;

		public int SponsorID
		{
			get { return sponsorID; }
			set { sponsorID = value; }
		}

		public int Ordine
		{
			get { return ordine; }
			set { ordine = value; }
		}

		public string Nome
		{
			get { return nome; }
			set { nome = value; }
		}

		public string ImagePath
		{
			get { return imagePath; }
			set { imagePath = value; }
		}

		public string WebsiteLink
		{
			get { return websiteLink; }
			set { websiteLink = value; }
		}

		public string Descrizione
		{
			get { return descrizione; }
			set { descrizione = value; }
		}

		public Sponsor()
		{
			descrizione = String.Empty;
			imagePath = String.Empty;
			nome = String.Empty;
			ordine = 0;
			sponsorID = 0;
			websiteLink = String.Empty;
		}

		public Sponsor(	int sponsorID, 
						int ordine, 
						string nome, 
						string imagePath, 
						string websiteLink, 
						string descrizione )
		{
			this.descrizione = descrizione;
			this.imagePath = imagePath;
			this.nome = nome;
			this.ordine = ordine;
			this.sponsorID = sponsorID;
			this.websiteLink = websiteLink;
		}

		public string Serialize()
		{
			// Text values are escaped so that quotes and angle brackets are read back by
			// Deserialize.
			string pattern = "<sponsor si=\"{0}\" o=\"{1}\" n=\"{2}\" ip=\"{3}\" wl=\"{4}\" d=\"{5}\" />";
			string modelData = string.Format( pattern,
											  this.sponsorID,
											  this.ordine,
											  Escape( this.nome ),
											  Escape( this.imagePath ),
											  Escape( this.websiteLink ),
											  Escape( this.descrizione ) );

			return modelData;
		}

		public void Deserialize( string modelData )
		{
			// Text groups may be empty, as the default constructor makes them; the numeric groups
			// need at least one character.
			Regex regex = new Regex( "<sponsor si=\"(?<sponsorId>[^\"]+)\" o=\"(?<ordine>[^\"]+)\" n=\"(?<nome>[^\"]*)\" ip=\"(?<imagePath>[^\"]*)\" wl=\"(?<websiteLink>[^\"]*)\" d=\"(?<descrizione>[^\"]*)\" />", RegexOptions.IgnoreCase | RegexOptions.Compiled );
			// The pattern is not anchored, so the first sponsor element found anywhere in the
			// input is used.
			Match match = regex.Match( modelData );
			// When nothing matches, every field keeps its previous value and no error is raised.
			if( match.Success )
			{
				this.descrizione = Unescape( Convert.ToString( match.Groups[ "descrizione" ] ) );
				this.imagePath = Unescape( Convert.ToString( match.Groups[ "imagePath" ] ) );
				this.nome = Unescape( Convert.ToString( match.Groups[ "nome" ] ) );
				// Convert.ToInt32 throws a FormatException if the matched text is not an integer.
				this.ordine = Convert.ToInt32( match.Groups[ "ordine" ].Value );
				this.websiteLink = Unescape( Convert.ToString( match.Groups[ "websiteLink" ] ) );
				this.sponsorID = Convert.ToInt32( match.Groups[ "sponsorId" ].Value );
			}
		}

		private static string Escape( string text )
		{
			// The ampersand is replaced first, so the entities added by the later replacements are
			// not escaped again. The result contains no double quote, so the regex groups in
			// Deserialize cannot end early.
			return text.Replace( "&", "&amp;" ).Replace( "\"", "&quot;" ).Replace( "<", "&lt;" ).Replace( ">", "&gt;" );
		}

		private static string Unescape( string text )
		{
			// The ampersand is restored last, so text such as "&amp;lt;" becomes "&lt;" and not
			// "<".
			return text.Replace( "&lt;", "<" ).Replace( "&gt;", ">" ).Replace( "&quot;", "\"" ).Replace( "&amp;", "&" );
		}
	}
}
