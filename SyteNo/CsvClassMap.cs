namespace CsvHelper.Configuration
{
    /// <summary>
    /// CsvHelper's earlier name of ClassMap&lt;T&gt;, which DeviceConfigCsvMapping derives from; CsvHelper 12 has the
    /// same class under its new name.
    /// </summary>
    public abstract class CsvClassMap<T> : ClassMap<T>
    {
    }
}
