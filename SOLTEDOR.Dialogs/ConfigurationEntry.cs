/*
 * Holds one tagged configuration value and its wire form: a tag byte, a sub-tag byte, a length
 * byte and then that many value bytes. Key folds tag and sub-tag into one integer, and
 * WriteTagAndSubtag writes only the first two bytes of that layout.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Extensions;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs
{
  public class ConfigurationEntry : SoltedorBinaryBase
  {
    public static int CalculateKey(ConfigurationTag tag, byte subTag)
    {
      // The tag fills the high byte and the sub-tag the low one, so each pair gets its own key:
      // tag 3 with sub-tag 5 gives 3*256+5 = 773.
      return subTag + (int) tag*256;
    }
  public ConfigurationEntry()
  {
  }

  #region Overrides of SoltedorBinaryBase

    public override void BuildByteData(SoltedorBinaryWriter writer)
    {
      writer.Write((byte)Tag);
      writer.Write(SubTag);
      writer.Write(Length);
      if (Length > 0)
      {
        writer.Write(Value);
      }
    }

    public override void FillFromByteData(SoltedorBinaryReader reader)
    {
      Tag = (ConfigurationTag)reader.ReadByte();
      SubTag = reader.ReadByte();

      var length = reader.ReadByte();
      // On a zero length no value bytes follow, and Value keeps whatever it held before the call.
      if (length > 0)
      {
        Value = reader.ReadBytes(length);
      }
    }

    #endregion

  public ConfigurationTag Tag { get; set; }
  public byte SubTag { get; set; }
  public byte[] Value { get; set; }
  public byte Length
    { 
      get
      {
        if(Value == null)
          return 0;
        return (byte)Value.Length;
      }
    }

    public int Key
    {
      get { return CalculateKey(Tag, SubTag); }
    }

    public void WriteTagAndSubtag(SoltedorBinaryWriter writer)
    {
      writer.Write((byte)Tag);
      writer.Write(SubTag);
    }
  }
}
