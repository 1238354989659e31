Imports SiMon_Classes

''' <summary>
''' Builds a cache of one template and two macros in different shapes, and checks which trigger
''' data-point names the parser collects from code headers, parameters, template metadata and
''' replacements.
''' </summary>
Public Class MacroTriggerParserServiceTests

    ''' <summary>
    ''' This is a "'Meta:" comment line carrying JSON with three inputs: $IN$ is a trigger
    ''' placeholder that the using macro fills, "fix" is a fixed trigger on FixedDK, and "quiet" has
    ''' no isTrigger flag.
    ''' </summary>
    Private Const TemplateMeta As String =
        "'Meta: {""sname"":""Tpl"",""inputDK"":[{""pname"":""$IN$"",""isTrigger"":true,""isPlaceholder"":true}," &
        "{""pname"":""fix"",""sname"":""FixedDK"",""isTrigger"":true},{""pname"":""quiet"",""sname"":""NoTrigger""}]}"

    ''' <summary>
    ''' Tpl has the header trigger Common plus the metadata above. M1 uses Tpl through its own Meta
    ''' line, and M2 names Tpl only through refMacroVorlage and has no header.
    ''' </summary>
    Private Shared Function CacheWithMacros() As clsCacheBase
        Dim cache As New clsCacheBase()
        cache.CachedMacroVorlagen.Add(New clsMacroVorlage With {.sName = "Tpl", .MacroText = "'TriggerDK: Common" & vbLf & TemplateMeta & vbLf & "Sub Main()"})
        ' The header lists B twice. The expected result holds A and B once each, in that order, so
        ' header names are deduplicated and sorted.
        Dim macro As New clsMacro With {.sName = "M1", .MacroText = "'TriggerDK: B, A,B" & vbCrLf &
            "'Meta: {""macroTemplate"":""Tpl"",""triggerDK"":[""Extra""],""replaces"":{""$IN$"":{""inputType"":""Standard"",""value"":""Sensor1""}}}"}
        ' Parameter values count as triggers too. P1 appears right after the header names.
        macro.ParamValues.Add("P1")
        cache.CachedMacros.Add(macro)
        cache.CachedMacros.Add(New clsMacro With {.sName = "M2", .refMacroVorlage = "Tpl", .MacroText = "no header"})
        Return cache
    End Function

    <Fact>
    Public Sub CollectsTriggersFromCodeParametersTemplateAndMetadata()
        Dim service As IMacroTriggerParserService = New MacroTriggerParserService(CacheWithMacros())
        ' The expected order follows the sources: the macro's header (A, B), its parameters (P1),
        ' the template header (Common), the template's fixed trigger (FixedDK), the placeholder's
        ' Standard value (Sensor1), and last the macro's own triggerDK list (Extra).
        Assert.Equal({"A", "B", "P1", "Common", "FixedDK", "Sensor1", "Extra"}, service.GetTriggers("M1", ManualMacroInvokeType.macro))
        ' A macro that names its template directly reads only the template's code header.
        Assert.Equal({"Common"}, service.GetTriggers("M2", ManualMacroInvokeType.macro))
        ' Read as a template, Tpl gives its header and FixedDK only. The placeholder has no value
        ' yet, and "quiet" is not a trigger.
        Assert.Equal({"Common", "FixedDK"}, service.GetTriggers("Tpl", ManualMacroInvokeType.macrovorlage))
        ' Looking up a template's name as a macro finds nothing, so the result is an empty list
        ' rather than an error.
        Assert.Empty(service.GetTriggers("Tpl", ManualMacroInvokeType.macro))
        ' A template that has a TriggerDK header but no sName and no Meta line reports no
        ' triggers.
        Assert.False(service.HasTriggers(New clsMacroVorlage With {.MacroText = "'TriggerDK: X"}))
    End Sub

    <Fact>
    Public Sub ConstantReplacesAreNoTriggers()
        Dim cache = CacheWithMacros()
        ' A Constant input puts a literal value into the placeholder, and that literal must not be
        ' reported as a trigger.
        cache.FindMacro("M1").MacroText = "'Meta: {""macroTemplate"":""Tpl"",""replaces"":{""$IN$"":{""inputType"":""Constant"",""value"":""42""}}}"
        Assert.DoesNotContain("42", New MacroTriggerParserService(cache).GetTriggers("M1", ManualMacroInvokeType.macro))
    End Sub

    <Fact>
    Public Sub ValidatesTemplateMetadata()
        Dim metaData As clsMacroTemplateMetaData = Nothing
        Assert.True(New clsMacroTemplateMetaDataParser(CacheWithMacros().FindMacroTemplate("Tpl")).TryGetFullMetaData(metaData))
        ' IsValidMetaData returns a two-case result: T0 means valid, and T1 carries the offending
        ' item and a message.
        Assert.True(metaData.IsValidMetaData().IsT0)
        Assert.Equal(3, metaData.InputDKs.Count)
        Assert.True(metaData.Equals(metaData.DeepClone()))
        Dim duplicated = metaData.DeepClone()
        ' After the first input is overwritten with the second, the clone no longer equals the
        ' original, so Equals compares the input lists item by item.
        duplicated.InputDKs(0) = duplicated.InputDKs(1)
        Assert.False(duplicated.Equals(metaData))

        ' Input 0 is a placeholder with no sName and still passed. The fixed input, however,
        ' becomes invalid when its sName is empty, and the result points to that very object.
        metaData.InputDKs(1).SName = ""
        Dim invalid = metaData.IsValidMetaData().AsT1
        Assert.Same(metaData.InputDKs(1), invalid.InvalidItem)
        ' A PName of only whitespace counts as missing. With inputs 0 and 1 both broken, the first
        ' in list order is the one reported.
        metaData.InputDKs(0).PName = " "
        Assert.Same(metaData.InputDKs(0), metaData.IsValidMetaData().AsT1.InvalidItem)
        ' A missing template sName is reported by this message even though item errors are still
        ' present.
        metaData.SName = ""
        Assert.Equal("No valid sname", metaData.IsValidMetaData().AsT1.InvalidMessage)

        ' Broken JSON returns False and sets the ByRef output to Nothing, replacing the valid
        ' object it held before.
        Assert.False(New clsMacroTemplateMetaDataParser(New clsMacroVorlage With {.MacroText = "'Meta: {broken"}).TryGetFullMetaData(metaData))
        Assert.Null(metaData)
    End Sub
End Class
