using System;
using NLog;

namespace SOLTEDOR.HelpFunctions.Tools
{
	public static class DatumUhrzeit
	{
		private static readonly Logger logger = LogManager.GetCurrentClassLogger();
		/// <summary>
		/// Note the 23:00 hour, unlike MaxGeraeteDate at midnight.
		/// </summary>
		private static DateTime GueltigBis2099 = new DateTime(2099, 12, 31, 23, 0, 0);
		public static readonly DateTime MaxGeraeteDate = new DateTime(2099, 12, 31);
		/// <summary>
		/// Device epoch for the Unix-time conversions below.
		/// </summary>
		public static readonly DateTime MinGeraeteDate = new DateTime(1970, 1, 1);

		/// <summary>
		/// Rechnet eine Lokalzeit anhand der Zeitzone in UTC um. Ist das Datum nicht größer als der Offset, wird es unverändert zurückgegeben.
		/// </summary>
		/// <param name="lokalzeit">Datum das in UTC umgerechnet werden soll.</param>
		/// <param name="timeZone">Zeitzone der Lokalzeit. Bei null wird das Datum unverändert zurückgegeben.</param>
		/// <returns>Datum in UTC.</returns>
		public static DateTime ConvertLocalTimeToUTC(DateTime lokalzeit, TimeZoneInfo timeZone)
		{
			DateTime utcTime = lokalzeit;
			if (timeZone != null)
			{
				TimeSpan timeOffset = timeZone.GetUtcOffset(lokalzeit);
				// Dates smaller than the offset are left alone so subtracting cannot fall below
				// DateTime.MinValue; with a negative offset the date is always converted.
				if (utcTime.Ticks > timeOffset.Ticks)
				{
					// Beispiel: Datum 2000-1-1 1:00 (Deutschland) => Subtract => 2000-1-1 0:00 UTC
					utcTime = lokalzeit.Subtract(timeOffset);
				}
			}
			return utcTime;
		}

		public static DateTime ConvertUTCToLocalTime(DateTime utcTime)
		{
			// Throws if utcTime has Kind Local.
			return TimeZoneInfo.ConvertTimeFromUtc(utcTime, TimeZoneInfo.Local);
		}

		/// <summary>
		/// Gibt true zurück wenn Datum ungültig ist.
		/// </summary>
		/// <param name="datum">Datum das geprüft werden soll</param>
		/// <returns>true wenn Datum ungültig ist.</returns>
		public static bool IsNull(DateTime datum)
		{
			// DateTime.MinValue serves as the empty date throughout this class.
			return datum == DateTime.MinValue;
		}

		/// <summary>
		/// Bestimm, dass ein Zeitpunkt innerhalb einer Zeitspanne liegt.
		/// </summary>
		public static bool IstZeitpunktInZeitspanne(DateTime datum, DateTime datumVor, DateTime datumNach)
		{
			// An empty point lies in the range only when the end is empty too; the start is then
			// ignored.
			if (IsNull(datum))
			{
				if (IsNull(datumNach))
				{
					return true;
				}
				return false;
			}

			//Wenn nur der von das bestehende Datum da ist dann muss nur dieses geprueft werden.
			bool vor = DateTime.Compare(datumVor, datum) <= 0;
			if (IsNull(datumNach))
				return vor;

			//Wenn bis und von dann alles prüfen.
			bool nach = DateTime.Compare(datumNach, datum) >= 0;
			// Both bounds are inclusive.
			return vor & nach;
		}

		public static bool IstDatumsbereichPlausibel(DateTime DatumVor, DateTime DatumNach)
		{
			DateTime nichtNull;
			// An empty start is replaced by now, so an empty start with an end in the past is
			// implausible.
			if (!IsNull(DatumVor))
				nichtNull = DatumVor;
			else
				nichtNull = DateTime.Now;

			if (!IsNull(DatumNach) && DateTime.Compare(nichtNull, DatumNach) > 0)
				return false;
			return true;
		}

		public static long ConvertDatumInUnixZeit(DateTime datumZeit)
		{
			long ret = 0;

			try
			{
				// Fractions of a second are truncated; dates before 1970 give negative values.
				ret = (long)(datumZeit - MinGeraeteDate).TotalSeconds;
			}
			catch (Exception e)
			{
				logger.Error("Fehler beim Konvertieren.",e);
				return 0;
			}
			return ret;
		}

		public static DateTime? Max(DateTime? a, DateTime? b)
		{
			// Both null gives null; a single null is treated as smaller than any value.
			if (a == null && b == null)
			{
				return a;
			}
			if (!a.HasValue)
			{
				return b;
			}
			if (!b.HasValue)
			{
				return a;
			}

			if (a.Value > b.Value)
				return a;

			return b;
		}

	    public static DateTime ConvertUnixZeitInDateTime(long Timestamp)
		{
			DateTime ret;
			try
			{
				ret = MinGeraeteDate;
				// AddSeconds throws beyond the DateTime range; that case returns
				// DateTime.MinValue, the empty date.
				ret = ret.AddSeconds(Timestamp);
			}
			catch (Exception e)
			{
				logger.Error("Fehler beim Konvertieren.", e);
				return DateTime.MinValue;
			}
			return ret;
		}

		public static DateTime GetGueltigBis2099()
		{
			return GueltigBis2099;
		}

		public static DateTime GetBiggerDateOr1970(DateTime firstDate, DateTime secondDate)
		{
			// Empty inputs are ignored, and anything before 1970 loses to the default.
			DateTime newDate = MinGeraeteDate;
			//Der 1.1.1970 dient als Default

			if (firstDate != DateTime.MinValue && firstDate > newDate)
				newDate = firstDate;

			if (secondDate != DateTime.MinValue && secondDate > newDate)
				newDate = secondDate;

			return newDate;
		}

		public static DateTime GetSmallerDateOr2099(DateTime firstDate, DateTime secondDate)
		{
			// Der 31.12.2099 dient als Default
			DateTime newDate = MaxGeraeteDate;

			// Empty inputs are ignored, and anything after 2099-12-31 00:00 loses to the default.
			if (firstDate != DateTime.MinValue && firstDate < newDate)
				newDate = firstDate;

			if (secondDate != DateTime.MinValue && secondDate < newDate)
				newDate = secondDate;

			return newDate;
		}


		/// <summary>
		/// Setzt die Uhrzeit eines Datums auf das Tagesende 23:59:59.
		/// Ein leeres Datum (0001-01-01 00:00:00) bleibt unverändert.
		/// </summary>
		public static DateTime ConvertToEndOfDayDate(DateTime date)
		{
			DateTime newDate;
			if (IsNull(date))
				newDate = date;
			else
				newDate = new DateTime(date.Year, date.Month, date.Day, 23, 59, 59);
			return newDate;
		}

		/// <summary>
		/// Setzt die Uhrzeit eines Datums auf den Tagesstart.
		/// Ein leeres Datum (0001-01-01 00:00:00) bleibt unverändert.
		/// </summary>
		public static DateTime ConvertToStartOfDayDate(DateTime date)
		{
			DateTime newDate;
			if (IsNull(date))
				newDate = date;
			else
				newDate = new DateTime(date.Year, date.Month, date.Day, 0, 0, 0);
			return newDate;
		}

		public static long ConvertDatumInDatestamp(DateTime DatumUhrzeit)
		{
			long ret = 0;
			string s = "";

			try
			{
				// Example: 2024-03-05 14:07:09 gives 20240305140709; the format fits in a long, so
				// Parse normally succeeds.
				s = String.Format("{0:yyyyMMddHHmmss}", DatumUhrzeit);
			}
			catch (Exception e)
			{
				logger.Error("Fehler beim Konvertieren.",e);
				return 0;
			}

			try
			{
				ret = Int64.Parse(s);
			}
			catch (Exception  e)
			{
				logger.Error("Fehler beim Parsen.", e);
				return 0;
			}

			return ret;
		}
	}
}
