// Stand-in for System.Data.OleDb (Mono has no OLE DB and there is no Access engine here), compiled into each
// C# program that sets UseOleDbStandIn, so that these classes win over System.Data's (warning CS0436, turned
// off). They only give the OleDbStandIn assembly's classes (stubs/OleDbStandIn) their System.Data.OleDb names.
namespace System.Data.OleDb
{
    public class OleDbConnection : OleDbStandIn.AccessConnection
    {
        public OleDbConnection() { }
        public OleDbConnection(string connectionString) : base(connectionString) { }
    }

    public class OleDbConnectionStringBuilder : OleDbStandIn.AccessConnectionStringBuilder { }

    public class OleDbCommand : OleDbStandIn.AccessCommand<OleDbConnection, OleDbDataReader>
    {
        public OleDbCommand() { }
        public OleDbCommand(string cmdText, OleDbConnection connection) : base(cmdText, connection) { }
    }

    public class OleDbDataReader : OleDbStandIn.AccessDataReader { }

    public class OleDbDataAdapter : OleDbStandIn.AccessDataAdapter
    {
        public OleDbDataAdapter(OleDbCommand selectCommand) : base(selectCommand) { }
    }
}
