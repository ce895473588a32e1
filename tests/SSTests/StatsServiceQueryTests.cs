using System;
using SStatSvc.SQL;
using Xunit;

namespace SSTests
{
    public class StatsServiceQuerySqlTests
    {
        [Fact]
        public void Select_ParsesFunctionArgumentsWhereAndOrder()
        {
            var q = (SQLSelectQuery)SQLQuery.Parse("SELECT * FROM fTopPages('1', '2024-03-01', '2024-03-02', 10, 'MixedCase') " +
                "WHERE uristemtext LIKE '*/docs/*' AND hits >= 2 ORDER BY Hits DESC");

            Assert.Equal(QueryTypes.SelectQuery, q.QueryType);
            Assert.Equal("ftoppages", q.TableName);
            Assert.Equal(new object[] { "1", "2024-03-01", "2024-03-02", "10", "mixedcase" }, q.paramValues.ToArray());
            Assert.Equal("MixedCase", q.paramValuesRaw[4]);
            Assert.Equal("hits desc", q.orderByClause);

            Assert.True(q.ValuePassesWhere("uristemtext", "/Docs/a.htm"));
            Assert.False(q.ValuePassesWhere("uristemtext", "/img/a.png"));
            Assert.True(q.ValuePassesWhere("hits", 2));
            Assert.False(q.ValuePassesWhere("hits", 1));
            Assert.True(q.ValuePassesWhere("views", 0));
        }

        [Fact]
        public void UpdateDeleteInsert_ParseTheirTables()
        {
            var u = (SQLUpdateQuery)SQLQuery.Parse("update config_server set DebugLevel=3 where 1=1");
            Assert.Equal(QueryTypes.UpdateQuery, u.QueryType);
            Assert.Equal("config_server", u.TableName);
            Assert.Contains("debuglevel=3", u.setStatements.ToArray());

            var d = (SQLDeleteQuery)SQLQuery.Parse("delete from config_sites where SiteID = 5");
            Assert.Equal(QueryTypes.DeleteQuery, d.QueryType);
            Assert.Equal("config_sites", d.TableName);
            Assert.Equal("SiteID = 5", d.whereClause);

            var i = SQLQuery.Parse("insert into remote_log values ('x')");
            Assert.Equal(QueryTypes.InsertQuery, i.QueryType);
            Assert.Equal("remote_log", i.TableName);

            var other = SQLQuery.Parse("drop table config_sites");
            Assert.Equal(QueryTypes.UnknownQuery, other.QueryType);
            Assert.Equal("", other.TableName);
        }

        [Theory]
        [InlineData("select * from", "must specify a table name")]
        [InlineData("select * from config_server where a = 1 set", "reserved word")]
        [InlineData("update config_server set debuglevel=3", "must specify a where statement")]
        [InlineData("delete from config_sites", "Must specify a where clause")]
        [InlineData("delete from config_sites where select", "reserved word")]
        [InlineData("insert into remote_log", "must specify a values statement")]
        public void BadStatements_Throw(string sql, string message)
        {
            var ex = Assert.Throws<Exception>(() => SQLQuery.Parse(sql));
            Assert.Contains(message, ex.Message);
        }
    }
}
