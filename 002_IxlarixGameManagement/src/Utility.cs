using System;
using System.Data.Common;
using System.Security.Cryptography;
using System.Collections.Specialized;
using System.Security.Cryptography.X509Certificates;
using System.Globalization;

namespace Ixlarix.GameManagement 
{
	// One internal Utility class - GetConfigValue,ConvertToStringArray,CheckUserName,CheckRoleName,CheckGameName,CheckPageIndexAndSize,CheckParameter
	internal class Utility
	{
		/// <summary>
		/// Gets the config value.
		/// </summary>
		/// <param name="configValue">The config value.</param>
		/// <param name="defaultValue">The default value.</param>
		/// <returns></returns>
		internal static string GetConfigValue(string configValue, string defaultValue)
		{
			// Null and empty both fall back to the default; whitespace does not.
			if (string.IsNullOrEmpty(configValue)) 
			{
				return defaultValue;
			}
			return configValue;
		}

		/// <summary>
		/// Converts to string array.
		/// </summary>
		/// <param name="sc">The sc.</param>
		/// <returns></returns>
		internal static string[] ConvertToStringArray(StringCollection sc) 
		{
			// An empty collection gives an empty array; a null collection throws.
			string[] arr = new string[sc.Count];
			sc.CopyTo(arr, 0);
			return arr;
		}

		internal static void CheckUserName(string userName)
		{
			// User and role names must be present, non-blank after trimming, at most 255 chars and
			// comma-free.
			CheckParameter(ref userName, true, true, true, 255, "username");
		}

		internal static void CheckRoleName(string roleName)
		{
			CheckParameter(ref roleName, true, true, true, 255, "rolename");
		}
		internal static void CheckGameName(string gameName)
		{
			// Game names may contain commas, unlike user and role names.
			CheckParameter(ref gameName, true, true, false, 255, "gameName");
		}

		internal static void CheckPageIndexAndSize(int pageIndex, int pageSize)
		{
			// Page index starts at 0, while page size must be at least 1.
			if (pageIndex < 0)
				throw new ArgumentException("Page index must 0 or greater.");
			if (pageSize < 1)
				throw new ArgumentException("Page size must be greater than 0.");
		}

		
		// Check the validity of a generic parameter
		// Parameters:
		//	param: parameter to check
		//	checkForNull: true is the parameter cannot be null
		//	checkIfEmpty: true id the parameter cannot be string.Empty
		//	checkForCommas: true if the parameter cannot contain commas
		//	maxSize: max size of the parameter
		//	paramName: parameter name, to provide more meaningful error messages
		private static void CheckParameter(
			ref string param,
			bool checkForNull,
			bool checkIfEmpty,
			bool checkForCommas,
			int maxSize,
			string paramName)
		{
			// A null is accepted silently when checkForNull is false, and no other check runs on
			// it.
			if (param == null)
			{
				if (checkForNull)
					throw new ArgumentNullException(paramName);

				return;
			}

			// Trimming happens before the length checks, so "  ab  " passes as "ab" with a length
			// of 2; through ref the caller gets the trimmed value.
			param = param.Trim();

			if (checkIfEmpty && param.Length < 1)
				throw new ArgumentException("The parameter '" + paramName + "' must not be empty.", paramName);

			// A maxSize of zero or less turns off the length limit.
			if (maxSize > 0 && param.Length > maxSize)
				throw new ArgumentException("The parameter '" + paramName + "' is too long: it must not exceed " +
					maxSize.ToString(System.Globalization.CultureInfo.InvariantCulture) + " chars in length.", paramName);

			if (checkForCommas && param.IndexOf(',') != -1)
				throw new ArgumentException("The parameter '" + paramName + "' must not contain commas.", paramName);
		}
	}
}
