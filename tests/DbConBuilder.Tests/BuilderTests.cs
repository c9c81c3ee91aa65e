/*
 * Reads keys back from the connection-string builders that DbConBuilder's factory methods return:
 * the Access builder's provider, file and password, the SQL Server builders' credentials,
 * Integrated Security and providerName, and the NHibernate variants, which carry no providerName.
 * A second class calls the Access and SQL factories from two threads at once and fails if a
 * caller's builder ever shows the other thread's values.
 */
using DbConBuilder;
using Xunit;

public class BuilderTests
{
    [Fact]
    public void AccessBuilderCarriesProviderFileAndEmptyPassword()
    {
        var b = AccessDbConBuilder.GetBuilderWithPassword(AccessDbProvider.AceOledb12, "", @"C:\exam\Csfkeyin.mdb");
        Assert.Equal("Microsoft.ACE.OLEDB.12.0", b["Provider"]);
        Assert.Equal(@"C:\exam\Csfkeyin.mdb", b["Data Source"]);
        // The password key is present even when the password is empty, with "" as its value.
        Assert.True(b.ContainsKey("Jet OLEDB:Database Password"));
        Assert.Equal("", b["Jet OLEDB:Database Password"]);
    }

    [Fact]
    public void SqlBuilderWithIdPasswordNamesTheProvider()
    {
        var b = SqlDbConBuilder.GetBuilderWithIdPassword("srv", "Exam", "sa", "pw");
        Assert.Equal("sa", b["User ID"]);
        Assert.Equal("pw", b["Password"]);
        // Integrated Security comes back as a boolean, so the test compares its ToString, "False"
        // or "True".
        Assert.Equal("False", b["Integrated Security"].ToString());
        Assert.Equal("System.Data.SqlClient", b["providerName"]);
    }

    [Fact]
    public void SqlBuilderIntegratedNamesTheProviderAndNoUser()
    {
        var b = SqlDbConBuilder.GetBuilderIntegrated("srv", "Exam");
        Assert.Equal("True", b["Integrated Security"].ToString());
        Assert.Equal("System.Data.SqlClient", b["providerName"]);
        Assert.False(b.ContainsKey("User ID"));
    }

    [Fact]
    public void NHibernateBuildersLeaveOutTheProvider()
    {
        var withId = SqlDbConBuilder.GetNHibernateDbBuilderWithIdPassword("srv", "Exam", "sa", "pw");
        Assert.Equal("Exam", withId["Initial Catalog"]);
        Assert.Equal("pw", withId["Password"]);
        Assert.False(withId.ContainsKey("providerName"));
        var integrated = SqlDbConBuilder.GetNHibernateDbBuildeIntegrated("srv", "Exam");
        Assert.Equal("True", integrated["Integrated Security"].ToString());
        Assert.False(integrated.ContainsKey("providerName"));
        Assert.False(integrated.ContainsKey("Password"));
    }
}

public class BuilderThreadTests
{
    [Fact]
    public void EachCallerGetsItsOwnBuilderWhenThreadsBuildAtOnce()
    {
        bool mixed = false;
        var threads = new System.Collections.Generic.List<System.Threading.Thread>();
        for (int t = 0; t < 2; t++)
        {
            // Declared inside the loop, so each thread captures its own name, "db0" or "db1".
            string name = "db" + t;
            threads.Add(new System.Threading.Thread(() =>
            {
                for (int i = 0; i < 20000 && !mixed; i++)
                {
                    // Each call passes this thread's name into a builder and reads it straight
                    // back; any mismatch sets the shared flag, which also stops both loops early.
                    if ((string)AccessDbConBuilder.GetBuilderWithPassword(AccessDbProvider.JetOledb40, name, name + ".mdb")["Data Source"] != name + ".mdb"
                        || (string)SqlDbConBuilder.GetBuilderWithIdPassword("srv", name, "sa", "pw")["Initial Catalog"] != name)
                        mixed = true;
                }
            }));
        }
        threads.ForEach(th => th.Start());
        // Both threads are started before either is joined, so their calls overlap.
        threads.ForEach(th => th.Join());
        Assert.False(mixed);
    }
}
