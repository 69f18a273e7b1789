/*
 * Holds static helpers shared by the providers: a default for missing config values, conversion of
 * a StringCollection to an array, and argument checks for user, role and application names and for
 * paging values. The name checks all pass through CheckParameter, which trims the value and then
 * rejects an empty result, more than 255 characters, and, for user and role names, commas, each
 * with ArgumentException. The wrappers pass their own parameter by ref, so the trimmed value stays
 * inside the check and callers keep using their original string.
 */
using System;
using System.Collections.Generic;
using System.Configuration.Provider;
using System.Globalization;
using System.Collections.Specialized;
using System.Security;
using System.Security.Permissions;
using System.Security.Cryptography;

namespace VelveMex.Providers
{
    internal class Utility
    {
        internal static string GetConfigValue(string configValue, string defaultValue)
        {
            // An empty string is treated the same as a missing value.
            if (String.IsNullOrEmpty(configValue))
                return defaultValue;

            return configValue;
        }

        internal static string[] ConvertToStringArray(StringCollection sc)
        {
            // The array is sized to the count, so an empty collection gives a zero-length array
            // rather than null.
            string[] strArray = new string[sc.Count];
            sc.CopyTo(strArray, 0);
            return strArray;
        }

        internal static void CheckUserName(string userName)
        {
            CheckParameter(ref userName, true, true, true, 255, "username");
        }

        internal static void CheckRoleName(string roleName)
        {
            CheckParameter(ref roleName, true, true, true, 255, "rolename");
        }

        internal static void CheckApplicationName(string applicationName)
        {
            // Unlike user and role names, application names may contain commas.
            CheckParameter(ref applicationName, true, true, false, 255, "applicationName");
        }

        internal static void CheckPageIndexAndSize(int pageIndex, int pageSize)
        {
            // The page index is zero-based; the smallest valid request is index 0 with size 1.
            if (pageIndex < 0)
                throw new ArgumentException("Page index must 0 or greater.");
            if (pageSize < 1)
                throw new ArgumentException("Page size must be greater than 0.");
        }

        private static void CheckParameter(ref string param, bool checkForNull, bool checkIfEmpty, bool checkForCommas, int maxSize, string paramName)
        {
            if (param == null)
            {
                if (!checkForNull)
                {
                    throw new ArgumentNullException(paramName);
                }
            }
            else
            {
                // Trimming before the length checks means a string of only spaces counts as empty,
                // and "  ab  " is measured as 2 characters.
                param = param.Trim();
                if (checkIfEmpty && param.Length < 1)
                {
                    throw new ArgumentException("The parameter '" + paramName + "' must not be empty.", paramName);
                }
                // A maxSize of zero or less turns off the length check.
                if (maxSize > 0 && param.Length > maxSize)
                {
                    throw new ArgumentException("The parameter '" + paramName + "' is too long: it must not exceed " +
                                                maxSize.ToString(CultureInfo.InvariantCulture) + " chars in length.",
                                                paramName);
                }
                if (checkForCommas && param.IndexOf(',') != -1)
                {
                    throw new ArgumentException("The parameter '" + paramName + "' must not contain commas.", paramName);
                }
            }
        }
    }


}
