/*
 * Date and time in a 10-byte layout: a 2-byte year, one byte each for month, day, hour, minute and
 * second, a week-of-year byte and a 2-byte day of year. The parts are stored separately and only
 * combined into a DateTime on demand, so parsed values are not checked until FullDate or ShortDate
 * is read.
 */
using System;
using System.Globalization;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
  public class FirmwareVersionDateDataset : SoltedorDataset
  {
    #region Constructors

    public FirmwareVersionDateDataset() : this(DateTime.Now)
    {
    }

    public FirmwareVersionDateDataset(DateTime time)
    {
      Year = (ushort)time.Year;
      Month = (byte)time.Month;
      Day = (byte)time.Day;
      Hour = (byte)time.Hour;
      Minute = (byte)time.Minute;
      Second = (byte)time.Second;

      // Week 1 runs from the first day of the year up to the first Sunday, and each Monday starts
      // the next week; the current culture's calendar does the counting, and CalendarDay counts
      // from 1.
      CalendarWeek = (byte)CultureInfo.CurrentCulture.Calendar.GetWeekOfYear(time, CalendarWeekRule.FirstDay, DayOfWeek.Monday);
      CalendarDay = (ushort) CultureInfo.CurrentCulture.Calendar.GetDayOfYear(time);
    }

    #endregion

    #region Properties

    public ushort Year { get; set; }
    public byte Month { get; set; }
    public byte Day { get; set; }
    public byte Hour { get; set; }
    public byte Minute { get; set; }
    public byte Second { get; set; }

    public byte CalendarWeek { get; set; }
    public ushort CalendarDay { get; set; }

    /// <summary>
    /// The DateTime constructor throws ArgumentOutOfRangeException for invalid parts such as month
    /// 0, so corrupt input fails here.
    /// </summary>
    public DateTime FullDate
    {
      get { return new DateTime(Year, Month, Day, Hour, Minute, Second); }
    }

    public DateTime ShortDate
    {
      get { return new DateTime(Year, Month, Day); }
    }

    #endregion

    #region Overrides of SoltedorDataset

    public override void FillFromByteData(SoltedorBinaryReader reader)
    {
      Year = reader.ReadUInt16();
      Month = reader.ReadByte();
      Day = reader.ReadByte();
      Hour = reader.ReadByte();
      Minute = reader.ReadByte();
      Second = reader.ReadByte();
      CalendarWeek = reader.ReadByte();
      CalendarDay = reader.ReadUInt16();
    }

    public override void BuildByteData(SoltedorBinaryWriter writer)
    {
      writer.Write(Year);
      writer.Write(Month);
      writer.Write(Day);
      writer.Write(Hour);
      writer.Write(Minute);
      writer.Write(Second);
      writer.Write(CalendarWeek);
      writer.Write(CalendarDay);
    }

    /// <summary>
    /// Uses the current culture's long date and long time patterns.
    /// </summary>
    public override string ToString()
    {
      var date = FullDate;
      return date.ToLongDateString() + " - " + date.ToLongTimeString() + string.Format(" Week: {0} Day: {1}", CalendarWeek, CalendarDay);
    }

    #endregion
  }
}
