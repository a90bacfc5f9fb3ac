using System;
using System.Collections.Generic;
using System.Globalization;
using GarmeBex.Entities;
using GarmeBex;

namespace SoltedorBoxRecipes
{
    public static class SoltedorBoxDSTFactory
    {
        const string Format = "yyyy-MM-ddTHH:mm:ssZ";

        /// <summary>
        /// From API level 14 onward, ten years are covered; below that, three.
        /// </summary>
        public static SoltedorBoxDST Make(SoltedorBoxInfo info)
        {
            if (info.IsApiVersionGreaterOrEqualThan(14))
            {
                return Make(10);
            }

            return Make(3);
        }

        public static SoltedorBoxDST Make(int yearCount)
        {
            var tzInfo = TimeZoneInfo.Local;
            // Years are counted from the current local year. Summer and Winter hold one entry per
            // year.
            var firstYear = DateTime.Now.Year;

            return MakeFromTimezone(tzInfo, firstYear, yearCount);
        }

        static SoltedorBoxDST MakeFromTimezone(TimeZoneInfo tzInfo, int firstYear, int yearCount)
        {
            var intervals = GetTransitionTimes(tzInfo, firstYear, yearCount);
            // BaseUtcOffset excludes daylight time. It is sent once, as whole seconds.
            var offset = tzInfo.BaseUtcOffset.TotalSeconds;
            var dst = new SoltedorBoxDST {
                LocalOffset = offset.ToString(CultureInfo.InvariantCulture),
                Summer      = new string[yearCount],
                Winter      = new string[yearCount],
            };

            var firstDst = false;
            var index    = 0;

            foreach (var interval in intervals)
            {
                // Years without a rule are skipped without advancing index, so their array slots
                // stay null. The filled slots are packed at the front.
                if (!interval.IsAvailable)
                {
                    continue;
                }

                if (!firstDst)
                {
                    firstDst = true;
                    // The delta is sent only once, taken from the first year that has a rule.
                    // Later years are assumed to share it.
                    dst.SummerDelta = interval.DeltaInSeconds.ToString(CultureInfo.InvariantCulture);
                }

                // Converts local standard time to UTC by subtracting the base offset. The start
                // transition is expressed in standard time, so only the base offset applies. For
                // example, 02:00 at UTC+3600 gives 01:00Z.
                dst.Summer[index] = interval.Summer.AddSeconds(-(int)offset).ToString(Format, CultureInfo.InvariantCulture);
                // The end transition is expressed in daylight time, so the delta is subtracted as
                // well. For example, 03:00 at offset 3600 with delta 3600 gives 01:00Z.
                dst.Winter[index] = interval.Winter.AddSeconds(-(int)offset - interval.DeltaInSeconds).ToString(Format, CultureInfo.InvariantCulture);
                if (++index > yearCount)
                {
                    break;
                }
            }

            return dst;
        }

        class SummerInterval
        {
            internal bool     IsAvailable    { get; set; }
            internal int      DeltaInSeconds { get; set; }
            internal DateTime Summer         { get; set; }
            internal DateTime Winter         { get; set; }
        }

        static IEnumerable<SummerInterval> GetTransitionTimes(TimeZoneInfo tzInfo, int firstYear, int yearCount)
        {
            var year = firstYear;

            // Yields exactly yearCount intervals, one per consecutive year, including those
            // without a rule.
            while (year < firstYear+yearCount)
            {
                yield return GetTransitionTimes(tzInfo, year);

                year++;
            }
        }

        static SummerInterval GetTransitionTimes(TimeZoneInfo tzInfo, int year)
        {
            var adjustments = tzInfo.GetAdjustmentRules();
            var refYear     = year;
            var dstYear     = year;

            if (adjustments.Length == 0)
            {
                return new SummerInterval { IsAvailable = false };
            }

            var adjustment = GetAdjustment(adjustments, refYear);

            if (adjustment == null)
            {
                return new SummerInterval { IsAvailable = false };
            }

            var interval = new SummerInterval {
                IsAvailable    = true,
                DeltaInSeconds = (int)adjustment.DaylightDelta.TotalSeconds,
            };

            var transitionStart = adjustment.DaylightTransitionStart;
            interval.Summer = TransitionTimeToDateTime(transitionStart, refYear);

            var transitionEnd = adjustment.DaylightTransitionEnd;

            // A southern-hemisphere rule ends daylight time in the following year, so the end date
            // is taken from the rule covering year+1 and stamped with that year. A rule that itself
            // reaches into year+1 (Mono builds one per daylight period), or the last rule, keeps its own.
            if (transitionEnd.Month < transitionStart.Month)
            {
                if (adjustment.DateEnd.Year == year)
                {
                    transitionEnd = (GetAdjustment(adjustments, year+1) ?? adjustment).DaylightTransitionEnd;
                }
                dstYear++;
            }

            interval.Winter = TransitionTimeToDateTime(transitionEnd, dstYear);
            // Mono's rules end on the last second of daylight time, one second before the switch.
            if (interval.Winter.Second == 59)
            {
                interval.Winter = interval.Winter.AddSeconds(1);
            }

            return interval;
        }

        static TimeZoneInfo.AdjustmentRule GetAdjustment(TimeZoneInfo.AdjustmentRule[] adjustments, int year)
        {
            TimeZoneInfo.AdjustmentRule found = null;
            foreach (var adjustment in adjustments)
            {
                // Rules are matched by calendar year only, and the last rule with daylight time
                // that overlaps the year wins: Mono builds one rule per half year, the winter ones
                // with no delta, so that is the one whose daylight time starts in the year.
                if (adjustment.DateStart.Year > year)
                {
                    continue;
                }

                if (adjustment.DateEnd.Year < year)
                {
                    continue;
                }

                if (adjustment.DaylightDelta != TimeSpan.Zero)
                {
                    found = adjustment;
                }
            }

            return found;
        }

        static DateTime TransitionTimeToDateTime(TimeZoneInfo.TransitionTime transition, int year)
        {
            if (transition.IsFixedDateRule)
            {
                // A fixed-date rule gives the local clock time of the switch, so the kind is left
                // Unspecified.
                return new DateTime(year, transition.Month, transition.Day, transition.TimeOfDay.Hour, transition.TimeOfDay.Minute, transition.TimeOfDay.Second, DateTimeKind.Unspecified);
            }

            // Use the Gregorian Calendar for all time zone transition calculations.
            var calendar = new GregorianCalendar();

            // Get the first day of the week of the month in which to start the daylight transition.
            int startOfWeek = transition.Week*7 - 6;

            // What day of the week is the first day of the month?
            int firstDayOfWeek = (int)calendar.GetDayOfWeek(new DateTime(year, transition.Month, 1));

            int day;

            int transitionDay = (int)transition.DayOfWeek;

            // The day is the first matching weekday on or after day startOfWeek. For example, with
            // Week 2 the count starts at day 8; if day 1 is Tuesday (2) and the target is Sunday
            // (0), the result is 8 + (7 - 2) + 0 = 13.
            if (firstDayOfWeek <= transitionDay)
            {
                // The day of the month should be in the first week, so calculate the day of the month
                // by subtracting the first day of the month from the day of the week for daylight transitioning.
                day = (startOfWeek + (transitionDay - firstDayOfWeek));
            }
            else
            {
                // The day of the month should be in the second or later
                // week, so do not subract a week. Just calculate the day of the month
                // from the day of the daylight transition and the day of the week on
                // which the month starts.
                day = startOfWeek + ((7 - firstDayOfWeek) + transitionDay);
            }

            // Week 5 means the last such weekday in the month. When the computed day overflows the
            // month, it is stepped back one week.
            if (day > calendar.GetDaysInMonth(year, transition.Month))
            {
                day -= 7;
            }

            return new DateTime(year, transition.Month, day, transition.TimeOfDay.Hour, transition.TimeOfDay.Minute, transition.TimeOfDay.Second, DateTimeKind.Unspecified);
        }
    }
}
