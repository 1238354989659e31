Imports SiMon_Classes

Public Class ShallowCompareHelperTests

    ''' <summary>
    ''' Only bez and Einheit vary between calls. sName and the value type are always the same.
    ''' </summary>
    Private Shared Function Point(bez As String, unit As String) As clsDataKonfig
        Return New clsDataKonfig With {.sName = "P", .bez = bez, .Einheit = unit, .valuetyp = clsDataKonfig.DataKonfigTyp._Numeric}
    End Function

    <Fact>
    Public Sub ListsEveryUnequalMarkedProperty()
        ' ShallowEquals returns T0 when the objects are equal, and T1 with the unequal properties
        ' and the item type when they are not.
        Assert.True(Point("Pump", "kW").ShallowEquals(Point("Pump", "kW")).IsT0)
        ' sName is not marked, so a renamed copy still counts as unchanged.
        Dim renamed = Point("Pump", "kW")
        renamed.sName = "Q"
        Assert.True(Point("Pump", "kW").ShallowEquals(renamed).IsT0)

        Dim diff = Point("Pump", "kW").ShallowEquals(Point("Fan", "W")).AsT1
        ' Only the marked properties that differ are listed. The test sorts the names because it
        ' does not rely on the helper's order.
        Assert.Equal({"bez", "Einheit"}, diff.UnequalProperties.Select(Function(p) p.Name).OrderBy(Function(n) n))
        Assert.Equal(GetType(clsDataKonfig), diff.ItemType)

        ' A history entry's copy is a history entry too, and compares unchanged.
        Dim entry As New clsXNSystemHistory With {.BEZ = "Limit", .WERTTEXT = "5"}
        Dim copy As Object = entry.Clone()
        Assert.True(entry.ShallowEquals(copy).IsT0)
    End Sub

    <Fact>
    Public Sub ComparesByteArraysByContent()
        ' The array holds fifteen bytes, 0 through 14. Changes at the first, a middle, a late and
        ' the last index must each be caught, and a 14-byte copy must differ by length alone.
        Dim a As Byte() = Enumerable.Range(0, 15).Select(Function(i) CByte(i)).ToArray()
        Assert.True(ShallowCompareHelper.AreEqual(a, a.ToArray()))
        For Each index In {0, 9, 12, 14}
            Dim b = a.ToArray()
            b(index) = 99
            Assert.False(ShallowCompareHelper.AreEqual(a, b))
        Next
        Assert.False(ShallowCompareHelper.AreEqual(a, a.Take(14).ToArray()))
        ' Nothing on one side compares as unequal instead of throwing.
        Assert.False(ShallowCompareHelper.AreEqual(Nothing, a))
    End Sub

    <Fact>
    Public Sub NormalisesLoneLineFeedsOnlyWhereAsked()
        Dim service As IWhitespaceNormaliseService = New WhitespaceNormaliseService()
        ' Only a line feed that has no carriage return before it counts as needing to be
        ' normalised.
        Assert.True(service.HasNewLineCharactersToNormalise("a" & vbLf & "b"))
        Assert.False(service.HasNewLineCharactersToNormalise("a" & vbCrLf & "b"))
        ' The lone line feed becomes Environment.NewLine, and the CRLF that was already there
        ' stays as it is.
        Assert.Equal("a" & Environment.NewLine & "b" & vbCrLf, service.NormaliseNewLineCharacters("a" & vbLf & "b" & vbCrLf))

        ' MacroText asks for normalising, bez does not.
        Dim normalised = Environment.NewLine <> vbLf
        ' Where NewLine is CRLF, normalising makes the two MacroText values equal. Where it is LF,
        ' they stay different. bez is never normalised, so it always differs.
        Dim m1 As New clsMacro With {.MacroText = "x" & vbLf & "y", .bez = "a" & vbLf}
        Dim m2 As New clsMacro With {.MacroText = "x" & vbCrLf & "y", .bez = "a" & vbCrLf}
        Dim diff = m1.ShallowEquals(m2).AsT1.UnequalProperties.Select(Function(p) p.Name).ToList()
        Assert.Contains("bez", diff)
        Assert.Equal(Not normalised, diff.Contains("MacroText"))
    End Sub
End Class
