using System;

namespace QuataVik.Core
{
    /// <summary>
    /// Ready-made dates relative to today: the first and last days of the current and the previous
    /// week (Monday to Sunday), month, quarter and year. The UI's period picker (007) and the
    /// formula engine's period functions (014) both read them.
    /// </summary>
    public static class SpecialDates
    {
        private static DateTime WeekStart(DateTime d)
        {
            return d.Date.AddDays(-(((int)d.DayOfWeek + 6) % 7));
        }

        public static DateTime WEEK_BEGIN => WeekStart(DateTime.Today);
        public static DateTime WEEK_END => WEEK_BEGIN.AddDays(6);
        public static DateTime PREVIOUS_WEEK_BEGIN => WEEK_BEGIN.AddDays(-7);
        public static DateTime PREVIOUS_WEEK_END => WEEK_BEGIN.AddDays(-1);

        public static DateTime MONTH_BEGIN => new DateTime(DateTime.Today.Year, DateTime.Today.Month, 1);
        public static DateTime MONTH_END => MONTH_BEGIN.AddMonths(1).AddDays(-1);
        public static DateTime PREVIOUS_MONTH_BEGIN => MONTH_BEGIN.AddMonths(-1);
        public static DateTime PREVIOUS_MONTH_END => MONTH_BEGIN.AddDays(-1);

        public static DateTime QUARTE_BEGIN => new DateTime(DateTime.Today.Year, (DateTime.Today.Month - 1) / 3 * 3 + 1, 1);
        public static DateTime QUARTE_END => QUARTE_BEGIN.AddMonths(3).AddDays(-1);
        public static DateTime PREVIOUS_QUARTE_BEGIN => QUARTE_BEGIN.AddMonths(-3);
        public static DateTime PREVIOUS_QUARTE_END => QUARTE_BEGIN.AddDays(-1);

        public static DateTime YEAR_BEGIN => new DateTime(DateTime.Today.Year, 1, 1);
        public static DateTime YEAR_END => new DateTime(DateTime.Today.Year, 12, 31);
        public static DateTime PREVIOUS_YEAR_BEGIN => YEAR_BEGIN.AddYears(-1);
        public static DateTime PREVIOUS_YEAR_END => YEAR_BEGIN.AddDays(-1);

        /// <summary>The first day of the last <paramref name="Days"/> days, today included.</summary>
        public static DateTime LAST_X_DAY_INTERVAL_BEGIN(short Days)
        {
            return DateTime.Today.AddDays(1 - Days);
        }
    }
}
