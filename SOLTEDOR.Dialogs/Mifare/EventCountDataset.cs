/*
 * Holds two 32-bit unsigned event numbers, the last and then the first still in the event store.
 * Both methods handle them in that same order, so the read and write layouts match.
 */
using SOLTEDOR.Enums;
using SOLTEDOR.HelpFunctions.Extensions;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
  public class EventCountDataset : SoltedorDataset
  {
    #region Properties

    public uint LastExistingEventInDB { get; set; }
    public uint FirstExistingEventInDB { get; set; }
    #endregion

    #region Overrides of SoltedorDataset

    public override void FillFromByteData(SoltedorBinaryReader reader)
    {
      LastExistingEventInDB = reader.ReadUInt32();
      FirstExistingEventInDB = reader.ReadUInt32();
    }

    public override void BuildByteData(SoltedorBinaryWriter writer)
    {
      writer.Write(LastExistingEventInDB);
      writer.Write(FirstExistingEventInDB);
    }

    #endregion

  }
}
