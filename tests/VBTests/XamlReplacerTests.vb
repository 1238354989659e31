Imports SiMon_Classes

Public Class XamlReplacerTests

    ''' <summary>
    ''' The cache holds one schema, Header, with $TITLE$ and $USERTAG$ placeholders, and a numeric
    ''' Pump1 whose current value is 5.
    ''' </summary>
    Private Shared Function CacheWithSchemas() As clsCacheBase
        Dim cache As New clsCacheBase()
        cache.CachedSchemaXAML.Add(New clsSchemaXAML With {.sName = "Header", .bXAML = "<TextBlock Text=""$TITLE$"" Tag=""$USERTAG$""/>"})
        Dim pump As New clsDataKonfig With {.sName = "Pump1", .valuetyp = clsDataKonfig.DataKonfigTyp._Numeric}
        pump.lastvaluenumeric = 5
        cache.DKCacheAdd(pump, False)
        Return cache
    End Function

    ''' <summary>
    ''' The template combines an include with a ReplaceTag pair, an inline value tag, two [SDK:]
    ''' tags (one for a missing point), a version block with an ELSE fallback, and a block every
    ''' version passes.
    ''' </summary>
    Private Const Template As String =
        "<Grid><SimonVis:simonInclude IncludeSchema=""Header"" ReplaceTag=""$TITLE$|Hello"" />" &
        "<Run Text=""$|SimonDK:Pump1|$""/><Run Tag=""[SDK:Pump1]""/><Run Tag=""[SDK:Nope]""/>" &
        "<!-- @VIEWERVERSION >=999.0 <Hidden/> @VIEWERVERSION --><Older/><!-- @VIEWERVERSION ELSE -->" &
        "<!-- @VIEWERVERSION >=0.0 <Shown/>@VIEWERVERSION --></Grid>"

    <Fact>
    Public Sub ReplaceAllExpandsIncludesTagsValuesAndVersionBlocks()
        ' The include becomes Header with $TITLE$ set to Hello and $USERTAG$ set to the user
        ' passed in. $|SimonDK:Pump1|$ becomes 5, [SDK:Pump1] becomes [Pump1], and the unknown
        ' point becomes [@xNetViewerDkNotFound]. The 999.0 block fails, so its fallback <Older/>
        ' is kept.
        Dim result = New DefaultXamlReplacer(CacheWithSchemas(), "user1").ReplaceAll(Template, 1)
        Assert.Equal("<Grid><TextBlock Text=""Hello"" Tag=""user1""/><Run Text=""5""/><Run Tag=""[Pump1]""/>" &
                     "<Run Tag=""[@xNetViewerDkNotFound]""/><Older/><Shown/></Grid>", result.Replacement)
        ' MayBeStatic is 1 here. It is 0 in the test where an include has to add a missing point.
        Assert.Equal(1, result.MayBeStatic)
    End Sub

    <Fact>
    Public Sub RegexReplacerReportsIncludesAndMissingSchemas()
        Dim replacer As New RegexXamlReplacer(CacheWithSchemas(), "u")
        ' The missing schema Gone leaves nothing in its place and produces an error message.
        Dim result = replacer.ReplaceAll("<SimonVis:simonInclude IncludeSchema=""Header"" ReplaceTag=""$TITLE$|Hi"" /><SimonVis:simonInclude IncludeSchema=""Gone"" />", 1)
        Assert.Equal("<TextBlock Text=""Hi"" Tag=""u""/>", result.Replacement)
        ' Includes names every schema asked for, including the one that does not exist.
        Assert.Equal({"Gone", "Header"}, result.Includes.OrderBy(Function(x) x))
        Assert.Equal({"Schema Gone does not exist."}, replacer.GetErrorMessages())
    End Sub

    <Fact>
    Public Sub VersionBlocksCompareByTheirOperator()
        Dim replacer As New DefaultXamlReplacer(New clsCacheBase(), "u")
        ' The version is 2.5.1. A block whose operator holds keeps its text, with the surrounding
        ' spaces, which is why the results are trimmed.
        Dim v = New Version(2, 5, 1)
        ' Both =2.5 and !=2.5 show that 2.5.1 counts as equal to 2.5.
        Assert.Equal("a", replacer.ReplaceVersionTags("<!-- @VIEWERVERSION =2.5 a @VIEWERVERSION -->", v).Trim())
        Assert.Equal("", replacer.ReplaceVersionTags("<!-- @VIEWERVERSION !=2.5 a @VIEWERVERSION -->", v))
        ' Against <2.5.1 and <=2.5.1, only the inclusive form is met.
        Assert.Equal("", replacer.ReplaceVersionTags("<!-- @VIEWERVERSION <2.5.1 a @VIEWERVERSION -->", v))
        Assert.Equal("a", replacer.ReplaceVersionTags("<!-- @VIEWERVERSION <=2.5.1 a @VIEWERVERSION -->", v).Trim())
        ' A version followed by "!" that is not met leaves a message naming the required version.
        Assert.Contains("Required: >=3.0", replacer.ReplaceVersionTags("<!-- @VIEWERVERSION 3.0! a @VIEWERVERSION -->", v))
        ' A fallback belongs to the block right before it.
        Assert.Equal("a<b/>d", replacer.ReplaceVersionTags("<!-- @VIEWERVERSION =2.5 a@VIEWERVERSION --><b/>" &
                                                           "<!-- @VIEWERVERSION 3.0 c@VIEWERVERSION -->d<!-- @VIEWERVERSION ELSE -->", v))
    End Sub

    <Fact>
    Public Sub DataPointIncludeAddsAMissingPointAsNumberZero()
        Dim cache As New clsCacheBase()
        ' The "DK:" prefix includes a data point. Fresh is not in the cache, so it is added as a
        ' numeric point with value 0, the include becomes "0", and MayBeStatic becomes 0.
        Dim result = New DefaultXamlReplacer(cache, "u").ReplaceAll("<SimonVis:simonInclude IncludeSchema=""DK:Fresh"" />", 1)
        Dim fresh = cache.GetDKFromCacheBySname("Fresh")
        Assert.Equal(clsDataKonfig.DataKonfigTyp._Numeric, fresh.valuetyp)
        Assert.Equal(0.0, fresh.lastvaluenumeric)
        Assert.Equal("0", result.Replacement)
        Assert.Equal(0, result.MayBeStatic)
    End Sub
End Class
