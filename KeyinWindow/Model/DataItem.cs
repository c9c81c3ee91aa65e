namespace KeyinWindow.Model
{
    /// <summary>
    /// The item that IDataService hands to its callback.
    /// </summary>
    public class DataItem
    {
    }
}
