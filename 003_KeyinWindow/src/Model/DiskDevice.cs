namespace KeyinWindow.Model
{
    /// <summary>
    /// 磁碟機裝置：item type of KeyinMainLVModel's drive lists (the drives themselves are listed as names).
    /// </summary>
    public class DiskDevice
    {
    }
}
