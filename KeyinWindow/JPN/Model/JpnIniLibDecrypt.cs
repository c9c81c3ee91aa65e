namespace KeyinWindow.JPN.Model
{
    /// <summary>
    /// A Japanese paper's .ini is read and decrypted as the English and numeric ones are.
    /// </summary>
    public class JpnIniLibDecrypt : KeyinWindow.Model.EngNumDecrypt
    {
    }
}
