/*
 * Plain holder for manufacturer id, name, product name and product data, serial and battery state.
 * It has no JSON attributes, so Newtonsoft writes each property under its C# name.
 */
namespace GarmeBex.Entities
{
  public class ManufacturerData
  {
 
    #region Properties

    public int ManufacturerId { get; set; }

    public string ManufacturerName { get; set; }

    public string ManufacturerProductName { get; set; }

    public string ManufacturerProductData { get; set; }

    public string Serial { get; set; }

    public string BatteryState { get; set; }
    #endregion
  }
}
