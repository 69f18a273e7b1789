/*
 * Value type that records one saved match: id, name, date, match type, set type, the local
 * player's seat and the players' names. Serialize writes a single `<md>` element whose attributes
 * hold the scalar fields and whose `<pl>` children hold the names. Deserialize reads that element
 * back into the struct it is called on. Dates use the invariant "dd/MM/yyyy HH:mm:ss" format and
 * enums are written as integers, so the two methods must stay in step.
 */
using System;
using System.Text;
using System.Text.RegularExpressions;

namespace Ixlarix.GameManagement.Types
{
    public struct MatchDetails
    {
        /// <summary>
        /// The match name may be empty, but each `&lt;pl&gt;` needs a non-empty position and name
        /// and the exact `" /&gt;"` spacing, or the whole element fails to match.
        /// </summary>
        public static Regex RegularExpression = new Regex(
            "<md id=\"(?<id>[^\"]+)\" nm=\"(?<name>[^\"]*)\" dt=\"(?<date>[^\"]+)\" tp=\"(?<type>[^\"]+)\" st=\"(?<setType>[^\"]+)\" pp=\"(?<playerPosition>[^\"]+)\">(?<players>(<pl po=\"[^\"]+\" nm=\"[^\"]+\" />)*)</md>",
            RegexOptions.IgnoreCase | RegexOptions.Compiled);

        public int ID;
        public string Name;
        public MatchType Type;
        public MatchSetType SetType;
        public DateTime Date;
        public OnTablePosition PlayerPosition;
        public string[] PlayerNames;


        public string Serialize() {
            StringBuilder sb;
            sb = new StringBuilder();

            sb.AppendFormat("<md id=\"{0}\" nm=\"{1}\" dt=\"{2}\" tp=\"{3}\" st=\"{4}\" pp=\"{5}\">", this.ID,
                this.Name, this.Date.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture), (int)this.Type, (int)this.SetType, (int)this.PlayerPosition);
            // Positions are written 1-based, so the name at index 0 gets po="1". PlayerNames must
            // be set, or its Length throws NullReferenceException.
            for (int i = 0; i < PlayerNames.Length; i++) {
                sb.AppendFormat("<pl po=\"{0}\" nm=\"{1}\" />", i + 1, PlayerNames[i]);
            }
            sb.Append("</md>");
            
            return sb.ToString();
        }

        public void Deserialize(string modelData)
        {
            Regex reCardItem = new Regex(
                "<pl po=\"(?<position>[^\"]+)\" nm=\"(?<playerName>[^\"]+)\" />",
                RegexOptions.IgnoreCase | RegexOptions.Compiled);

            Match m = RegularExpression.Match(modelData);

            // If the text does not match, every field keeps its previous value.
            if (m.Success) {
                this.ID = Convert.ToInt32(m.Groups["id"].Value);
                this.Name = m.Groups["name"].Value;
                this.Date = DateTime.ParseExact(m.Groups["date"].Value, "dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture);
                this.Type = (MatchType)Convert.ToInt32(m.Groups["type"].Value);
                this.SetType = (MatchSetType)Convert.ToInt32(m.Groups["setType"].Value);
                this.PlayerPosition = (OnTablePosition)Convert.ToInt32(m.Groups["playerPosition"].Value);

                // Player elements are searched across all of modelData, not only inside the
                // matched `<md>` element.
                System.Text.RegularExpressions.MatchCollection mc = reCardItem.Matches(modelData);

                // The array length is the numeric value of Type. For example, a Type of 4 gives
                // four slots, and a po outside 1 to that value throws IndexOutOfRangeException.
                this.PlayerNames = new string[(int)this.Type];

                int pno;
                foreach (Match m2 in mc) {

                    pno = Convert.ToInt32(m2.Groups["position"].Value);
                    // po is 1-based, so po="1" fills index 0, matching Serialize.
                    this.PlayerNames[pno-1] = m2.Groups["playerName"].Value;
                }
            }
        }
    }
}
