using System;
using System.Globalization;

public class DateAndTime
{
/// <summary>
/// Evaluates a specified date interval to determine the number of date units between two specified dates.
/// </summary>
/// <remarks>
///  This method is a conversion of Microsoft.VisualBasic.DateAndTime.DateDiff
/// </remarks>
/// <param name="interval"> The date interval you want to evaluate or calculate (ie. DateInterval.WeekOfYear). </param>
/// <param name="dt1"> The first date in the calculation. </param>
/// <param name="dt2"> The second (and later) date in the calculation. </param>
/// <returns> Returns the number of interval units between the two dates. </returns>
public static long DateDiff(DateInterval interval, System.DateTime dt1, System.DateTime dt2)
{
   // Uses the current culture's first day of week, which only changes the result for WeekOfYear.
   return DateAndTime.DateDiff(interval, dt1, dt2, System.Globalization.DateTimeFormatInfo.CurrentInfo.FirstDayOfWeek);
}

static private int GetQuarter(int nMonth)
		{
         // Months 1-3 give quarter 1, 4-6 quarter 2, 7-9 quarter 3, anything else quarter 4.
         if(nMonth <= 3) return 1;
         if(nMonth <= 6) return 2;
         if(nMonth <= 9) return 3;
         return 4;
		}



/// <summary>
/// Evaluates a specified date interval to determine the number of date units between two specified dates.
/// </summary>
/// <remarks>
///  This method is a conversion of Microsoft.VisualBasic.DateAndTime.DateDiff
/// </remarks>
/// <param name="interval"> The date interval you want to evaluate or calculate (ie. DateInterval.WeekOfYear). </param>
/// <param name="dt1"> The first date in the calculation. </param>
/// <param name="dt2"> The second (and later) date in the calculation. </param>
/// <param name="eFirstDayOfWeek"> 
/// Specifies the first day of the week. 
/// Usage of this parameter is important only when they differ by different weeks depending on what day is considered the beginning of the week; 
/// For example, difference in weeks between Sat and Sun is different depending on whether the week start on Sun or Mon.
/// </param>
/// <returns> Returns the number of interval units between the two dates. </returns>
public static long DateDiff(DateInterval interval, System.DateTime dt1, System.DateTime dt2, System.DayOfWeek eFirstDayOfWeek)
{
 
   
   if(interval == DateInterval.Year)
   {
      // Counts calendar years only: 31 Dec to 1 Jan of the next year gives 1.
      return dt2.Year - dt1.Year;
   }

   if(interval == DateInterval.Month)
   {
      // Counts calendar months: 2010-11 to 2011-02 gives (2-11) + 12*1 = 3, whatever the days.
      return (dt2.Month - dt1.Month) + (12 * (dt2.Year - dt1.Year));
   }

   // Day and smaller units come from elapsed time, truncated toward zero, so 1.9 days gives 1 and
   // -1.9 gives -1.
   System.TimeSpan TS = dt2 - dt1;

   if(interval == DateInterval.Day || interval == DateInterval.DayOfYear)
   {
      return Round(TS.TotalDays); 
   }

   if(interval == DateInterval.Hour)
   {
      return Round(TS.TotalHours); 
   }

   if(interval == DateInterval.Minute)
   {
      return Round(TS.TotalMinutes); 
   }

   if(interval == DateInterval.Second)
   {
      return Round(TS.TotalSeconds); 
   }

   if(interval == DateInterval.Weekday)
   {
      return Round(TS.TotalDays / 7.0); 
   }

   if(interval == DateInterval.WeekOfYear)
   {

	  while (dt2.DayOfWeek != eFirstDayOfWeek) dt2 = dt2.AddDays(-1);
	  while (dt1.DayOfWeek != eFirstDayOfWeek) dt1 = dt1.AddDays(-1);
	  // Both dates were first moved back to the start of their week, so this counts week
	  // boundaries crossed rather than whole elapsed weeks.
	  TS = dt2 -dt1;

      return Round(TS.TotalDays / 7.0);
   }

      
   if(interval == DateInterval.Quarter)
   {
      double dStartQuarter = GetQuarter(dt1.Month);
      double dEndQuarter = GetQuarter(dt2.Month);
      double quarters = dEndQuarter - dStartQuarter;
      double yrs = (dt2.Year - dt1.Year) * 4; 

      // Quarter of Nov 2010 (4) to Feb 2011 (1) gives (1-4) + 4 = 1.
      return Round(quarters + yrs);
   }

   // Any interval not handled above gives 0.
   return 0;
}

/// <summary>
/// Truncates toward zero so negative spans mirror positive ones instead of rounding down.
/// </summary>
private static long Round(double dVal)
{
   if( dVal >= 0)
      return (long)System.Math.Floor(dVal); 
   else
      return (long)System.Math.Ceiling(dVal);
}   



}
