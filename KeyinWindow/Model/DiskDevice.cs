namespace KeyinWindow.Model
{
    /// <summary>
    /// Item type of KeyinMainLVModel's drive lists (the drives themselves are listed as names).
    /// </summary>
    public class DiskDevice
    {
    }
}
