/*
 * Reads a battery byte scaled by 16/1000 and a temperature converted from the following character
 * as a signed value.
 */
using SOLTEDOR.HelpFunctions.Extensions;
using SOLTEDOR.HelpFunctions.Tools;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
  public class FlashBatteryValueDataset : SoltedorDataset
  {
    #region Properties

    public double BatteryVoltage { get; set; }

    public int Temperatrue { get; set; }

    #endregion

    #region Overrides of SoltedorDataset

    public override void FillFromByteData(SoltedorBinaryReader reader)
    {
      var tmpBatt = reader.ReadByte();
      var tmpTemp = reader.ReadChar();

      //ACHTUNG: falsche Messwerte werden einfach weggelassen
      if (tmpBatt < 253 && tmpBatt > 0)
      {
        // Reached only for raw values 1 to 252, so 0 and values of 253 or more leave both
        // properties at their earlier values; raw 200 gives 200*16/1000.0 = 3.2.
        BatteryVoltage = (tmpBatt)*16/1000.0;
        Temperatrue = TypConvertierungen.SignedCharToInteger(tmpTemp);
      }

    }

    #endregion

  
  }
}
