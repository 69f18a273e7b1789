/*
 * Exposes a player's profile as typed properties over the inherited
 * GetPropertyValue/SetPropertyValue store, and adds match statistics, fidelity and suspension
 * indices and a level that live only in fields of the object. Each stored property reads and
 * writes one entry keyed by the same name as the property. Some getters cast the raw value
 * directly and let failures reach the caller, while others catch any failure and return a fixed
 * default. GetProfile obtains an instance for a user name through ProfileBase.Create, and the role
 * constructor seeds the field-backed statistics for one role.
 */
using System;
using System.Configuration.Provider;
using System.Web;
using System.Web.Configuration;
using System.Web.Profile;
using System.Xml.Serialization;

using Ixlarix.GameManagement.Types;
using Ixlarix.CommunicationLayer;

namespace Ixlarix.GameManagement.Server
{	
	/// <summary>
	/// GetProfile casts the result of ProfileBase.Create to this type, so the profile configuration
	/// has to make Create return a ServerPlayerProfile or a subclass; otherwise that cast throws
	/// InvalidCastException.
	/// </summary>
	public class ServerPlayerProfile : BasePlayerProfile
	{
		/// <summary>
		/// These statistics fields are never passed to SetPropertyValue, so they hold only what
		/// this object was given and start at zero unless the role constructor or a setter changes
		/// them.
		/// </summary>
		private int matchPlayedCount;
		private int wonMatchCount;
		private int lostMatchCount;
		private int abandonCount;
		private int technicalAbandonCount;
		private float suspensionMatchIndex;

		// Standard profile fields
		public virtual string FirstName
		{
			get 
			{
				// Guarded getter: any exception from the lookup or the cast is swallowed and the
				// empty string is returned, so a missing or mistyped entry reads as empty instead
				// of failing; a stored null still comes back as null, because casting null to
				// string succeeds.
				string firstName = string.Empty;

				try
				{
					firstName = (string)GetPropertyValue("FirstName");
				}
				catch
				{
					firstName = string.Empty;
				}

				return firstName;
			}
			set {SetPropertyValue("FirstName", value);}
		}
		public virtual string LastName
		{
			get 
			{
				// Same fallback as FirstName: a failing lookup or cast reads as an empty string.
				string lastName = string.Empty; 
				try
				{
					lastName = (string)GetPropertyValue("LastName");
				}
				catch
				{
					lastName = string.Empty;
				}
				return lastName;
			}
			set {SetPropertyValue("LastName", value);}
		}
		public virtual DateTime BirthDate	
		{ 
			get 
			{
				// DateTime.MinValue is returned when the entry is missing or holds something other
				// than a boxed DateTime, including null, since unboxing null to DateTime throws
				// and is caught below.
				DateTime birthDate = DateTime.MinValue;

				try
				{
					birthDate = (DateTime)GetPropertyValue("BirthDate");
				}
				catch
				{
					birthDate = DateTime.MinValue;
				}

				return birthDate;
			}
			set {SetPropertyValue("BirthDate", value);}
		}
		public override Gender Gender	
		{ 
			get 
			{
				Gender gender = Gender.NotSet;

				try
				{
					// Unboxing to the enum succeeds only when the stored object is a boxed Gender
					// or a boxed value of its underlying type; anything else, or null, falls back
					// to NotSet.
					gender = (Gender)GetPropertyValue("Gender");
				}
				catch
				{
					gender = Gender.NotSet;
				}

				return gender; 
			}
			set {SetPropertyValue("Gender", value);}
		}
		public virtual string City
		{
			get
			{
				string city = string.Empty;
	
				try
				{
					// City, PersonalStatus, ZipCode, Region and Province follow the same guarded
					// pattern, so a failure never leaves these getters.
					city = (string)GetPropertyValue("City");
				}
				catch
				{
					city = string.Empty;
				}
				return city;
			}
			set {SetPropertyValue("City", value);}
		}
		public virtual string PersonalStatus
		{
			get 
			{
				string personalStatus = string.Empty;
	
				try
				{
                    personalStatus = (string)GetPropertyValue("PersonalStatus");
				}
				catch
				{
                    personalStatus = string.Empty;
				}

				return personalStatus;
			}
			set {SetPropertyValue("PersonalStatus", value);}
		}
		public virtual string ZipCode
		{
			get 
			{
				string zipCode = string.Empty;

				try
				{
					zipCode = (string)GetPropertyValue("ZipCode");
				}
				catch
				{
					zipCode = string.Empty;
				}

				return zipCode;
			}
			set {SetPropertyValue("ZipCode", value);}
		}
		public virtual string Region
		{
			get 
			{
				string region = string.Empty;
	
				try
				{
					region = (string)GetPropertyValue("Region");
				}
				catch
				{
					region = string.Empty;
				}
				return region;
			}
			set {SetPropertyValue("Region", value);}
		}
		public virtual string Province
		{
			get 
			{
				string province = string.Empty;
	
				try
				{
					province = (string)GetPropertyValue("Province");
				}
				catch
				{
					province = string.Empty;
				}

				return province;
			}
			set {SetPropertyValue("Province", value);}
		}
		public virtual string Country
		{
			// Unlike the guarded getters above, this direct cast lets any exception from
			// GetPropertyValue reach the caller; a stored null is simply returned as null.
			get {return (string)GetPropertyValue("Country");}
			set {SetPropertyValue("Country", value);}
		}
		public virtual string Street
		{
			get {return (string)GetPropertyValue("Street");}
			set {SetPropertyValue("Street", value);}
		}
		public virtual string PhoneNumber
		{
			get {return (string)GetPropertyValue("PhoneNumber");}
			set {SetPropertyValue("PhoneNumber", value);}
		}
		public virtual string MobilePhoneNumber
		{
			get {return (string)GetPropertyValue("MobilePhoneNumber");}
			set {SetPropertyValue("MobilePhoneNumber", value);}
		}
		public virtual string ColorEyes
		{
			get {return (string)GetPropertyValue("ColorEyes");}
			set {SetPropertyValue("ColorEyes", value);}
		}
		public virtual string ColorHair
		{
			get {return (string)GetPropertyValue("ColorHair");}
			set {SetPropertyValue("ColorHair", value);}
		}
		public virtual string Carattere
		{
			get {return (string)GetPropertyValue("Carattere");}
			set {SetPropertyValue("Carattere", value);}
		}
		public virtual string Occupation
		{
			get {return (string)GetPropertyValue("Occupation");}
			set {SetPropertyValue("Occupation", value);}
		}
		public virtual string Interests
		{
			get {return (string)GetPropertyValue("Interests");}
			set {SetPropertyValue("Interests", value);}
		}
		public virtual string Signature
		{
			get {return (string)GetPropertyValue("Signature");}
			set {SetPropertyValue("Signature", value);}
		}
		public virtual string SignatureFormatted
		{
			get {return (string)GetPropertyValue("SignatureFormatted");}
			set {SetPropertyValue("SignatureFormatted", value);}
		}
		public virtual string PublicEmail
		{
			get {return (string)GetPropertyValue("PublicEmail");}
			set {SetPropertyValue("PublicEmail", value);}
		}
		public virtual string WebAddress
		{
			get {return (string)GetPropertyValue("WebAddress");}
			set {SetPropertyValue("WebAddress", value);}
		}
		public virtual string BlogAddress
		{
			get {return (string)GetPropertyValue("BlogAddress");}
			set {SetPropertyValue("BlogAddress", value);}
		}
		public virtual string PhotoUrl
		{
			get {return (string)GetPropertyValue("PhotoUrl");}
			set {SetPropertyValue("PhotoUrl", value);}
		}
		public virtual string ProfileThumbnailUrl
		{
			get 
			{
				string profileThumbnailUrl = string.Empty;

				try
				{
					// Guarded like FirstName, so thumbnail and avatar URLs read as empty when the
					// entry cannot be read.
					profileThumbnailUrl = (string)GetPropertyValue("ProfileThumbnailUrl");
				}
				catch
				{
					profileThumbnailUrl = string.Empty;
				}

				return profileThumbnailUrl;
			}
			set {SetPropertyValue("ProfileThumbnailUrl", value);}
		}		
		public override string AvatarUrl
		{
			get 
			{
				string avatarUrl = string.Empty;

				try
				{
					avatarUrl = (string)GetPropertyValue("AvatarUrl");
				}
				catch
				{
					avatarUrl = string.Empty;
				}

				return avatarUrl;
			}
			set {SetPropertyValue("AvatarUrl", value);}
		}
		public virtual string MSNContact
		{
			get {return (string)GetPropertyValue("MSNContact");}
			set {SetPropertyValue("MSNContact", value);}
		}
		public virtual string SkypeContact
		{
			get {return (string)GetPropertyValue("SkypeContact");}
			set {SetPropertyValue("SkypeContact", value);}
		}
		public virtual string YahooContact
		{
			get {return (string)GetPropertyValue("YahooContact");}
			set {SetPropertyValue("YahooContact", value);}
		}
		public virtual string ICQContact
		{
			get {return (string)GetPropertyValue("ICQContact");}
			set {SetPropertyValue("ICQContact", value);}
		}
		public virtual string ShortDescription
		{
			get {return (string)GetPropertyValue("ShortDescription");}
			set {SetPropertyValue("ShortDescription", value);}
		}		
		public virtual string TaxCode
		{
			get {return (string)GetPropertyValue("TaxCode");}
			set {SetPropertyValue("TaxCode", value);}
		}
		public virtual DateTime SubscriptionDate
		{
			// Value-type casts such as this one unbox the stored object, so a null entry throws
			// NullReferenceException and a differently typed one throws InvalidCastException,
			// instead of yielding a default.
			get {return (DateTime)GetPropertyValue("SubscriptionDate");}
			set {SetPropertyValue("SubscriptionDate", value);}
		}
		public virtual DateTime ExpirationDate
		{   
			get {return (DateTime)GetPropertyValue("ExpirationDate");}
			set {SetPropertyValue("ExpirationDate", value);}
		}
		public virtual bool IsPublicFirstName
		{            
			// The unguarded IsPublic flags throw on a missing or null entry in the same way as the
			// DateTime getters; only IsPublicGender and IsPublicProvince fall back to false.
			get {return (bool)GetPropertyValue("IsPublicFirstName");}
			set {SetPropertyValue("IsPublicFirstName", value);}
		}
		public virtual bool IsPublicLastName
		{
			get {return (bool)GetPropertyValue("IsPublicLastName");}
			set {SetPropertyValue("IsPublicLastName", value);}
		}
		public virtual bool IsPublicGender
		{
			get
			{
				try
				{
					// Any failure here, including a null entry, reads as false.
					return (bool)GetPropertyValue("IsPublicGender");
				}
				catch
				{
					return false;
				}
			}
			set {SetPropertyValue("IsPublicGender", value);}
		}
		public virtual bool IsPublicBirthDate
		{
			get {return (bool)GetPropertyValue("IsPublicBirthDate");}
			set {SetPropertyValue("IsPublicBirthDate", value);}
		}
		public virtual bool IsPublicPersonalStatus
		{
			get {return (bool)GetPropertyValue("IsPublicPersonalStatus");}
			set {SetPropertyValue("IsPublicPersonalStatus", value);}
		}
		public virtual bool IsPublicCity
		{
			get {return (bool)GetPropertyValue("IsPublicCity");}
			set {SetPropertyValue("IsPublicCity", value);}
		}
		public virtual bool IsPublicZipCode
		{
			get {return (bool)GetPropertyValue("IsPublicZipCode");}
			set {SetPropertyValue("IsPublicZipCode", value);}
		}
		public virtual bool IsPublicProvince
		{
			get 
			{
				bool isPublicProvince = false;
	
				try
				{
					isPublicProvince = (bool)GetPropertyValue("IsPublicProvince");
				}
				catch
				{
					isPublicProvince = false;
				}

				return isPublicProvince;
			}
			set {SetPropertyValue("IsPublicProvince", value);}
		}
		public virtual bool IsPublicRegion
		{
			get {return (bool)GetPropertyValue("IsPublicRegion");}
			set {SetPropertyValue("IsPublicRegion", value);}
		}
		public virtual bool IsPublicCountry
		{
			get {return (bool)GetPropertyValue("IsPublicCountry");}
			set {SetPropertyValue("IsPublicCountry", value);}
		}
		public virtual bool IsPublicStreet
		{
			get {return (bool)GetPropertyValue("IsPublicStreet");}
			set {SetPropertyValue("IsPublicStreet", value);}
		}
		public virtual bool IsPublicPhoneNumber
		{
			get {return (bool)GetPropertyValue("IsPublicPhoneNumber");}
			set {SetPropertyValue("IsPublicPhoneNumber", value);}
		}
		public virtual bool IsPublicMobilePhoneNumber
		{
			get {return (bool)GetPropertyValue("IsPublicMobilePhoneNumber");}
			set {SetPropertyValue("IsPublicMobilePhoneNumber", value);}
		}
		public virtual bool IsPublicColorEyes
		{
			get {return (bool)GetPropertyValue("IsPublicColorEyes");}
			set {SetPropertyValue("IsPublicColorEyes", value);}
		}
		public virtual bool IsPublicColorHair
		{
			get {return (bool)GetPropertyValue("IsPublicColorHair");}
			set {SetPropertyValue("IsPublicColorHair", value);}
		}
		public virtual bool IsPublicCarattere
		{
			get {return (bool)GetPropertyValue("IsPublicCarattere");}
			set {SetPropertyValue("IsPublicCarattere", value);}
		}
		public virtual bool IsPublicOccupation
		{
			get {return (bool)GetPropertyValue("IsPublicOccupation");}
			set {SetPropertyValue("IsPublicOccupation", value);}
		}
		public virtual bool IsPublicMSNContact
		{
			get {return (bool)GetPropertyValue("IsPublicMSNContact");}
			set {SetPropertyValue("IsPublicMSNContact", value);}
		}
		public virtual bool IsPublicSkypeContact
		{
			get {return (bool)GetPropertyValue("IsPublicSkypeContact");}
			set {SetPropertyValue("IsPublicSkypeContact", value);}
		}
		public virtual bool IsPublicYahooContact
		{
			get {return (bool)GetPropertyValue("IsPublicYahooContact");}
			set {SetPropertyValue("IsPublicYahooContact", value);}
		}
		public virtual bool IsPublicICQContact
		{
			get {return (bool)GetPropertyValue("IsPublicICQContact");}
			set {SetPropertyValue("IsPublicICQContact", value);}
		}
		public virtual bool EnableOnlineStatus
		{
			get {return (bool)GetPropertyValue("EnableOnlineStatus");}
			set {SetPropertyValue("EnableOnlineStatus", value);}
		}
		public virtual bool EnableDisplayInMemberList
		{
			get {return (bool)GetPropertyValue("EnableDisplayInMemberList");}
			set {SetPropertyValue("EnableDisplayInMemberList", value);}
		}
		public virtual bool EnablePrivateMessages
		{
			get {return (bool)GetPropertyValue("EnablePrivateMessages");}
			set {SetPropertyValue("EnablePrivateMessages", value);}
		}
		public virtual bool EnableHtmlEmail
		{
			get {return (bool)GetPropertyValue("EnableHtmlEmail");}
			set {SetPropertyValue("EnableHtmlEmail", value);}
		}		
		public virtual bool EnableEmail
		{
			get {return (bool)GetPropertyValue("EnableEmail");}
			set {SetPropertyValue("EnableEmail", value);}
		}		
		public virtual bool EnableAvatar
		{
			get {return (bool)GetPropertyValue("EnableAvatar");}
			set {SetPropertyValue("EnableAvatar", value);}
		}		
		public virtual bool EnableThreadTracking
		{
			get {return (bool)GetPropertyValue("EnableThreadTracking");}
			set {SetPropertyValue("EnableThreadTracking", value);}
		}				
		public virtual int TotalPosts
		{
			// Unboxing to int requires the stored object to be exactly a boxed int; a boxed long
			// or short throws InvalidCastException rather than converting.
			get {return (int)GetPropertyValue("TotalPosts");}
			set {SetPropertyValue("TotalPosts", value);}
		}		
		/// <summary>
		/// Field-backed from here on: reads and writes touch only this object, with no
		/// SetPropertyValue call.
		/// </summary>
		public virtual int MatchPlayedCount
		{
			get {return matchPlayedCount;}
			set {matchPlayedCount = value;}
		}
		public virtual int WonMatchCount
		{
			get {return wonMatchCount;}
			set {wonMatchCount = value;}
		}
		public virtual int LostMatchCount
		{
			get {return lostMatchCount;}
			set {lostMatchCount = value;}
		}
		public virtual int AbandonCount
		{
			get {return abandonCount;}
			set {abandonCount = value;}
		}
		public virtual int TecnichalAbandonCount
		{
			get {return technicalAbandonCount;}
			set {technicalAbandonCount = value;}
		}
		/// <summary>
		/// Starts at 5.0 for every instance, including those built by the parameterless
		/// constructor.
		/// </summary>
		private float fidelityIndex = 5.0f;

		public float FidelityIndex
		{
			get { return fidelityIndex; }
			set { fidelityIndex = value; }
		}
		public virtual float SuspensionMatchIndex
		{
			get {return suspensionMatchIndex;}
			set {suspensionMatchIndex = value;}
		}		
		public override int Score
		{
			// score is not declared in this class; this override reads and writes that field
			// directly instead of going through the property store.
			get {return score;}
			set {score = value;}
		}
		public virtual string DateFormat
		{
			get {return (string)GetPropertyValue("DateFormat");}
			set {SetPropertyValue("DateFormat", value);}
		}		
		public virtual double Timezone
		{
			// The stored value must be a boxed double; a boxed float or int throws
			// InvalidCastException instead of widening.
			get {return (double)GetPropertyValue("Timezone");}
			set {SetPropertyValue("Timezone", value);}
		}		
		public virtual bool ForceLogin
		{
			get {return (bool)GetPropertyValue("ForceLogin");}
			set {SetPropertyValue("ForceLogin", value);}
		}
		public virtual string Language
		{
			get {return (string)GetPropertyValue("Language");}
			set {SetPropertyValue("Language", value);}
		}		
		public virtual string Theme
		{
			get {return (string)GetPropertyValue("Theme");}
			set {SetPropertyValue("Theme", value);}
		}		
		public virtual UserAccountStatus UserAccountStatus
		{
			get 
			{
				try
				{
					// Any failure, including a missing or null entry, reports ApprovalPending
					// instead of throwing.
					return (UserAccountStatus)GetPropertyValue("UserAccountStatus");
				}
				catch
				{
					return UserAccountStatus.ApprovalPending;
				}
			}
			set {SetPropertyValue("UserAccountStatus", value);}			
		}		
		public virtual string ActivationKey
		{
			get {return (string)GetPropertyValue("ActivationKey");}
			set {SetPropertyValue("ActivationKey", value);}
		}		
		public virtual int Visits
		{
			get {return (int)GetPropertyValue("Visits");}
			set {SetPropertyValue("Visits", value);}
		}		
		public virtual ModerationLevel ModerationLevel
		{
			get {return (ModerationLevel)GetPropertyValue("ModerationLevel");}
			set {SetPropertyValue("ModerationLevel", value);}
		}		

		public virtual DateTime BannedUntil
		{
			get {return (DateTime)GetPropertyValue("BannedUntil");}
			set {SetPropertyValue("BannedUntil", value);}
		}		

		public virtual DateTime LastActivityDate
		{
			get {return (DateTime)GetPropertyValue("LastActivityDate");}
			set {SetPropertyValue("LastActivityDate", value);}
		}		

		public virtual string EnablePostPreviewPopup
		{
			get {return (string)GetPropertyValue("EnablePostPreviewPopup");}
			set {SetPropertyValue("EnablePostPreviewPopup", value);}
		}

		/// <summary>
		/// Each instance gets its own default Level, so PlayerLevel is non-null unless a caller
		/// assigns null.
		/// </summary>
		private Level playerLevel = new Level();
		public virtual Level PlayerLevel
		{
			get { return playerLevel; }
			set { playerLevel = value; }
		}

		public virtual ServerPlayerProfile GetProfile(string username)
		{
			// Uses no state of the instance it is called on: ProfileBase.Create builds a fresh
			// profile for the given user name, and the cast throws InvalidCastException if the
			// configured profile type is not this class or a subclass.
			return (ServerPlayerProfile)ProfileBase.Create(username);
		}

        /// <summary>
        /// Creates a profile without a role; field-backed statistics keep their defaults, with
        /// fidelityIndex at 5.0 and a default Level.
        /// </summary>
        public ServerPlayerProfile()
        {
        }

        public ServerPlayerProfile(UserRole role)
        {
            // Only UserRole.Ambasciatore sets anything; for any other role the object keeps the
            // same defaults as the parameterless constructor.
            switch (role)
            {
                case UserRole.Ambasciatore:
                   abandonCount = 0;
                   // avatarUrl and gender are fields not declared in this class; the AvatarUrl and
                   // Gender overrides here read the property store, so these assignments do not
                   // change what those properties return.
                   avatarUrl = "";
                   // Reassigns the same 5.0 that the field initializer already set.
                   fidelityIndex = 5.0f;
                   gender = Gender.NotSet;
                   lostMatchCount = 0;
                   matchPlayedCount = 0;
                   // Replaces the default Level from the field initializer with one built from
                   // 100, 0 and the two titles.
                   playerLevel = new Level(100,
                                      0,
                                      "Emissario",
                                      "Emissaria");
                   score = 0;
                   suspensionMatchIndex = 0;
                   technicalAbandonCount = 0;
                   break;
            }
        }
	}
}
