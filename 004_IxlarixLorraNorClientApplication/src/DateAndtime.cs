using System;

    /// <summary>
    /// Fornisce funzioni per il calcolo della differenza tra due oggetti DateTime.
    /// </summary>
    public class DateAndTime
    {
        /// <summary>
        /// Restituisce il numero di intervalli di tempo compresi tra due date.
        /// </summary>
        /// <param name="interval">Intervallo da utilizzare quando si calcola la differenza.</param>
        /// <param name="dt1">Data iniziale.</param>
        /// <param name="dt2">Data finale.</param>
        /// <returns>Valore di tipo Long che esprime il numero di intervalli di tempo compresi tra le due date.</returns>
        public static long DateDiff(DateInterval interval, DateTime dt1, DateTime dt2)
        {
            // The current culture's first day of week matters only for WeekOfYear.
            return DateDiff(interval, dt1, dt2, System.Globalization.DateTimeFormatInfo.CurrentInfo.FirstDayOfWeek);
        }

        private static int GetQuarter(int nMonth)
        {
            if (nMonth <= 3)
            {
                return 1;
            }
            else if (nMonth <= 6)
            {
                return 2;
            }
            else if (nMonth <= 9)
            {
                return 3;
            }
            else
            {
                return 4;
            }
        }

        /// <summary>
        /// Restituisce il numero di intervalli di tempo compresi tra due date.
        /// </summary>
        /// <param name="interval">Intervallo da utilizzare quando si calcola la differenza.</param>
        /// <param name="dt1">Data iniziale.</param>
        /// <param name="dt2">Data finale.</param>
        /// <param name="eFirstDayOfWeek">Costante che esprime il primo giorno della settimana.</param>
        /// <returns>Valore di tipo Long che esprime il numero di intervalli di tempo compresi tra le due date.</returns>
        public static long DateDiff(DateInterval interval, DateTime dt1, DateTime dt2, DayOfWeek eFirstDayOfWeek)
        {
            if (interval == DateInterval.Year)
            {
                // Counts year boundaries crossed, not elapsed years: 31 Dec 2020 to 1 Jan 2021
                // gives 1.
                return (dt2.Year - dt1.Year);
            }

            if (interval == DateInterval.Month)
            {
                // Counts month boundaries: Nov 2020 to Feb 2021 gives (2 - 11) + 12 * 1 = 3.
                return (dt2.Month - dt1.Month) + (12 * (dt2.Year - dt1.Year));
            }

            TimeSpan ts = dt2 - dt1;

            if (interval == DateInterval.Day || interval == DateInterval.DayOfYear)
            {
                return Round(ts.TotalDays);
            }

            if (interval == DateInterval.Hour)
            {
                return Round(ts.TotalHours);
            }

            if (interval == DateInterval.Minute)
            {
                return Round(ts.TotalMinutes);
            }

            if (interval == DateInterval.Second)
            {
                return Round(ts.TotalSeconds);
            }

            if (interval == DateInterval.Weekday)
            {
                // Whole 7-day spans, not working days: a 13-day span gives 1.
                return Round(ts.TotalDays / 7.0);
            }

            if (interval == DateInterval.WeekOfYear)
            {
                // Moving both dates back to the start of their week makes the count the number of
                // week starts crossed.
                while (dt2.DayOfWeek != eFirstDayOfWeek)
                {
                    dt2 = dt2.AddDays(-1);
                }

                while (dt1.DayOfWeek != eFirstDayOfWeek)
                {
                    dt1 = dt1.AddDays(-1);
                }

                ts = dt2 - dt1;
                return Round(ts.TotalDays / 7.0);
            }

            if (interval == DateInterval.Quarter)
            {
                double nQuarter1 = GetQuarter(dt1.Month);
                double nQuarter2 = GetQuarter(dt2.Month);
                double nQuarterDiff = nQuarter2 - nQuarter1;
                double nYearDiff = 4 * (dt2.Year - dt1.Year);
                // Q4 2020 to Q1 2021 gives (1 - 4) + 4 = 1.
                return Round(nQuarterDiff + nYearDiff);
            }

            // Any other interval gives 0.
            return 0;
        }

        /// <summary>
        /// Truncates toward zero rather than rounding to nearest, so 2.7 gives 2 and -2.7 gives -2;
        /// a negative span counts only whole units.
        /// </summary>
        private static long Round(double dVal)
        {
            if (dVal >= 0)
            {
                return (long)Math.Floor(dVal);
            }
            else
            {
                return (long)Math.Ceiling(dVal);
            }
        }

    }
