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
			// Values are inserted as-is, so a double quote inside any field produces text that
			// Deserialize cannot match.
			string pattern = "<sponsor si=\"{0}\" o=\"{1}\" n=\"{2}\" ip=\"{3}\" wl=\"{4}\" d=\"{5}\" />";
			string modelData = string.Format( pattern,
											  this.sponsorID,
											  this.ordine,
											  this.nome,
											  this.imagePath,
											  this.websiteLink,
											  this.descrizione );

			return modelData;
		}

		public void Deserialize( string modelData )
		{
			// Each group needs at least one character, so a record with any empty string field, as
			// the default constructor makes, does not match and the object is left unchanged.
			Regex regex = new Regex( "<sponsor si=\"(?<sponsorId>[^\"]+)\" o=\"(?<ordine>[^\"]+)\" n=\"(?<nome>[^\"]+)\" ip=\"(?<imagePath>[^\"]+)\" wl=\"(?<websiteLink>[^\"]+)\" d=\"(?<descrizione>[^\"]+)\" />", RegexOptions.IgnoreCase | RegexOptions.Compiled );
			Match match = regex.Match( modelData );
			// On no match nothing is changed and no error is reported.
			if( match.Success )
			{
				this.descrizione = Convert.ToString( match.Groups[ "descrizione" ] );
				this.imagePath = Convert.ToString( match.Groups[ "imagePath" ] );
				this.nome = Convert.ToString( match.Groups[ "nome" ] );
				// Convert.ToInt32 throws FormatException if the matched text is not a number.
				this.ordine = Convert.ToInt32( match.Groups[ "ordine" ].Value );
				this.websiteLink = Convert.ToString( match.Groups[ "websiteLink" ] );
				this.sponsorID = Convert.ToInt32( match.Groups[ "sponsorId" ].Value );
			}
		}
	}
}
