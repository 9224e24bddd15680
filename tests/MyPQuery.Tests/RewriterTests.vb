Imports MyPQuery
Imports Xunit

' The rules of SqlQueryRewriter that the re-aggregation of shared/JOBS.md rests on.
Public Class RewriterTests
    ''' <summary>
    ''' BuildEmptyResultQuery returns the re-aggregating query over the table "res" and sets
    ''' sEmptyQuery through ByRef to the original query with its WHERE turned into 0=1 and its ORDER
    ''' BY and LIMIT dropped, as the first test shows.
    ''' </summary>
    Private Shared Function Rewrite(ByVal sQuery As String, ByRef sEmptyQuery As String) As String
        Return SqlQueryRewriter.BuildEmptyResultQuery(sQuery, sEmptyQuery, "res")
    End Function

    <Fact>
    Public Sub ReaggregatesOverAliasesAndMapsGroupAndOrderToThem()
        Dim sEmpty As String = ""
        ' COUNT and SUM become SUM over the per-node column, while MIN and MAX stay. An unaliased
        ' MIN(amount) uses its own text as the column name, and ORDER BY COUNT(*) maps to `n`,
        ' with asc written as ASC.
        Assert.Equal("SELECT `region` AS `region`,SUM(`n`) AS `n`,SUM(`total`) AS `total`,MIN(`MIN(amount)`) AS `MIN(amount)`,MAX(`top`) AS `top` FROM res GROUP BY `region` ORDER BY `n` DESC,`region` ASC LIMIT 5 ",
                     Rewrite("SELECT t.region, COUNT(*) AS n, SUM(t.amount) AS total, MIN(amount), MAX(amount) AS top FROM sales t WHERE amount > 0 GROUP BY t.region ORDER BY COUNT(*) DESC, t.region asc LIMIT 5", sEmpty))
        Assert.Equal("SELECT t.region, COUNT(*) AS n, SUM(t.amount) AS total, MIN(amount), MAX(amount) AS top FROM sales t WHERE 0=1 GROUP BY t.region ", sEmpty)
    End Sub

    ''' <summary>
    ''' Modifiers such as SQL_NO_CACHE are dropped while DISTINCT, DISTINCTROW and ALL are kept.
    ''' Commas inside parentheses or quotes do not split columns, and "indistinct" is not taken for
    ''' DISTINCT.
    ''' </summary>
    <Theory>
    <InlineData("SELECT DISTINCT SQL_NO_CACHE region FROM sales", "SELECT DISTINCT `region` AS `region` FROM res ")>
    <InlineData("SELECT DISTINCTROW SQL_BIG_RESULT region FROM sales", "SELECT DISTINCTROW `region` AS `region` FROM res ")>
    <InlineData("select all high_priority STRAIGHT_JOIN SQL_CALC_FOUND_ROWS" & vbLf & "region from sales", "SELECT ALL `region` AS `region` FROM res ")>
    <InlineData("SELECT region INTO OUTFILE '/tmp/x' FROM sales", "SELECT `region` AS `region` INTO OUTFILE '/tmp/x' FROM res ")>
    <InlineData("SELECT CONCAT(region, ',', amount) AS label, 'a,b' FROM sales", "SELECT `label` AS `label`,`'a,b'` AS `'a,b'` FROM res ")>
    <InlineData("SELECT CONCAT(UPPER(region), '-', amount) AS label FROM sales GROUP BY CONCAT(UPPER(region), '-', amount)", "SELECT `label` AS `label` FROM res GROUP BY `label` ")>
    <InlineData("SELECT small + indistinct AS n FROM sales", "SELECT `n` AS `n` FROM res ")>
    Public Sub KeepsOrDropsKeywordsAndSplitsOnlyTopLevelCommas(ByVal sQuery As String, ByVal sExpected As String)
        ' A literal passed to the ByRef parameter goes as a temporary copy, so the empty query is
        ' discarded here.
        Assert.Equal(sExpected, Rewrite(sQuery, ""))
    End Sub
End Class
