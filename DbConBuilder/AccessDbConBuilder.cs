/*
 * Builds an Access connection string as key/value pairs from a provider name, file path and
 * database password. The AccessDbProvider constants are the two provider names a caller can pass.
 */
using System.Data.Common;

namespace DbConBuilder
{
    public class AccessDbConBuilder
    {
        /// <summary>
        /// One builder per thread; each call replaces it, so keep the returned instance.
        /// </summary>
        [System.ThreadStatic]
        private static DbConnectionStringBuilder builder;
        public static DbConnectionStringBuilder GetBuilderWithPassword(string provider,string password, string filepath)
        {
            builder = new DbConnectionStringBuilder();
            builder.Add("Provider",provider);
            builder.Add("Data Source",filepath);
            builder.Add("Jet OLEDB:Database Password", password);

            return builder;
        }
    }
    public struct AccessDbProvider
    {
        public const string JetOledb40 = "Microsoft.Jet.Oledb.4.0";
        public const string AceOledb12 = "Microsoft.ACE.OLEDB.12.0";
    }
}
