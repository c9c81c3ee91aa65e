/*
 * Builds SQL Server connection strings as key/value pairs, using either a SQL login or integrated
 * Windows security. The first two methods also add a providerName entry naming
 * System.Data.SqlClient. The NHibernate variants set the same keys without it. Every method
 * replaces a thread-static builder field and returns the new instance.
 */
using System.Data.Common;

namespace DbConBuilder
{
    public class SqlDbConBuilder
    {
       [System.ThreadStatic]
       private static DbConnectionStringBuilder builder;
        public static DbConnectionStringBuilder GetBuilderWithIdPassword(string datasource,string initialCatalog,string ID,string password)
        {
            // The static field is per thread and replaced on every call; use the returned
            // instance, not the field.
            builder = new DbConnectionStringBuilder();
            builder.Add("Data Source",datasource);
            builder.Add("Initial Catalog", initialCatalog);
            builder.Add("User ID", ID);
            builder.Add("Password", password);
            // An explicit false makes the connection authenticate with the given User ID and
            // Password rather than the process's Windows identity.
            builder.Add("Integrated Security", false);
            // providerName names the ADO.NET provider rather than a server setting.
            builder.Add("providerName", "System.Data.SqlClient");

            return builder;
        }
        public static DbConnectionStringBuilder GetBuilderIntegrated(string datasource, string initialCatalog)
        {
            builder = new DbConnectionStringBuilder();
            builder.Add("Data Source", datasource);
            builder.Add("Initial Catalog", initialCatalog);
            // True means no User ID or Password keys are needed, because the server authenticates
            // the calling Windows identity.
            builder.Add("Integrated Security", true);
            builder.Add("providerName", "System.Data.SqlClient");
            return builder;
        }
        public static DbConnectionStringBuilder GetNHibernateDbBuilderWithIdPassword(string datasource, string initialCatalog, string ID, string password)
        {
            builder = new DbConnectionStringBuilder();
            builder.Add("Data Source", datasource);
            builder.Add("Initial Catalog", initialCatalog);
            builder.Add("User ID", ID);
            builder.Add("Password", password);
            builder.Add("Integrated Security", false);

            return builder;

        }
        public static DbConnectionStringBuilder GetNHibernateDbBuildeIntegrated(string datasource, string initialCatalog)
        {
            builder = new DbConnectionStringBuilder();
            builder.Add("Data Source", datasource);
            builder.Add("Initial Catalog", initialCatalog);
            builder.Add("Integrated Security", true);
            return builder;
        }
    }
}
