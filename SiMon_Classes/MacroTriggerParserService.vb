''' <summary>
''' Collects the names of trigger data keys for macros and macro templates from several sources and
''' merges them. These sources are a leading 'TriggerDK: comment line in the code, up to ten
''' parameter values, template input metadata marked as trigger, and, for macros without a template
''' reference, the replacement values in the macro's own metadata. The public HasTriggers and
''' GetTriggers calls all go through the Friend TryGetTriggers overloads, and only GetTriggers
''' removes duplicates. Templates are always resolved from the shared cache by an exact,
''' case-sensitive name match.
''' </summary>
Public Class MacroTriggerParserService
  Implements IMacroTriggerParserService

#Region "constructor"

  ''' <summary>
  ''' The cache is the only source used to resolve macros and templates by name, both here and when
  ''' a macro refers to its template.
  ''' </summary>
  Public Sub New(cache As clsCacheBase)
    _Cache = cache
  End Sub

#End Region

#Region "fields"

  Private ReadOnly _Cache As clsCacheBase

#End Region


#Region "methods"

  Public Function HasTriggers(item As clsMacro) As Boolean Implements IMacroTriggerParserService.HasTriggers

    ' Passing Nothing is enough, because this overload of TryGetTriggers always assigns a fresh
    ' list before filling it.
    Return TryGetTriggers(item, Nothing)

  End Function

  Public Function HasTriggers(item As clsMacroVorlage) As Boolean _
    Implements IMacroTriggerParserService.HasTriggers

    ' The template overload creates the list itself when given Nothing, and it includes template
    ' IO metadata because checkMetaTriggers defaults to True.
    Return TryGetTriggers(item, Nothing)

  End Function

  Public Function GetTriggers(item As clsMacro) As List(Of String) Implements IMacroTriggerParserService.GetTriggers

    Dim resultContainer As New List(Of String)
    If TryGetTriggers(item, resultContainer) Then
      ' Distinct is needed because the same key can come from the code header, a parameter and the
      ' metadata. The first occurrence keeps its position.
      Return resultContainer.Distinct.ToList
    End If

    Return New List(Of String)

  End Function

  Public Function GetTriggers(item As clsMacroVorlage) As List(Of String) _
    Implements IMacroTriggerParserService.GetTriggers

    Dim resultContainer As New List(Of String)
    If TryGetTriggers(item, resultContainer) Then
      Return resultContainer.Distinct.ToList
    End If

    Return New List(Of String)

  End Function

  Public Function GetTriggers(itemName As String, macroType As ManualMacroInvokeType) As List(Of String) Implements IMacroTriggerParserService.GetTriggers

    Dim resultContainer As New List(Of String)

    ' An unknown name, or an invoke type other than the two handled, falls through to an empty
    ' list.
    Select Case macroType
      Case ManualMacroInvokeType.macro
        Dim macro As clsMacro = _Cache.CachedMacros.FirstOrDefault(Function(x) String.Equals(x.sName, itemName))
        If macro IsNot Nothing Then
          Return GetTriggers(macro)
        End If

      Case ManualMacroInvokeType.macrovorlage
        Dim macroVorlage As clsMacroVorlage =
            _Cache.CachedMacroVorlagen.FirstOrDefault(Function(x) String.Equals(x.sName, itemName))
        If macroVorlage IsNot Nothing Then
          Return GetTriggers(macroVorlage)
        End If
    End Select

    Return New List(Of String)

  End Function

  ''' <summary>
  ''' Combines code header, parameter values and template triggers. If the macro names its template,
  ''' only that template's code header and parameters count. Otherwise the template name is read
  ''' from the macro metadata, and the template's non-placeholder IO triggers plus the macro's
  ''' metadata triggers are added as well.
  ''' </summary>
  Friend Function TryGetTriggers(item As clsMacro, ByRef resultItems As List(Of String)) As Boolean

    ' Any list the caller passed in is discarded, so the result only holds what this call found.
    resultItems = New List(Of String)

    Dim triggersMacroCode As List(Of String) = GetTriggersFromCode(item)
    Dim triggersParamNames As List(Of String) = GetTriggersFromParamNames(item)

    Dim metaTriggers As New List(Of String)
    Dim templateTriggers As New List(Of String)
    Dim macroTemplate As String = item.refMacroVorlage
    If Not String.IsNullOrWhiteSpace(macroTemplate) Then

      Dim macroVorlage As clsMacroVorlage =
          _Cache.CachedMacroVorlagen.FirstOrDefault(Function(x) String.Equals(x.sName, macroTemplate))
      If macroVorlage IsNot Nothing Then
        ' False skips the template's IO metadata, so a referenced template contributes only its
        ' code header and parameter values.
        TryGetTriggers(macroVorlage, templateTriggers, False)
      End If
    Else

      'Not having a macro template is deprecated!
      Dim metaDataParser As New clsMacroMetaDataParser(item, True)
      Dim metaData As clsMacroMetaData = Nothing
      ' If the metadata cannot be parsed, macroTemplate keeps its original blank value and the
      ' lookup below uses that.
      If metaDataParser.TryGetFullMetaData(metaData) Then macroTemplate = metaData.MacroTemplate

      Dim macroVorlage As clsMacroVorlage =
          _Cache.CachedMacroVorlagen.FirstOrDefault(Function(x) String.Equals(x.sName, macroTemplate))
      If macroVorlage IsNot Nothing Then
        TryGetTriggers(macroVorlage, templateTriggers, True)
        Dim templateInputsIOTriggers As Object = GetTemplateInputIOTriggerInputs(macroVorlage)
        ' Placeholder trigger inputs of the template are matched against the macro's replacements
        ' to find the concrete keys they stand for.
        TryGetMacroMetaTriggers(item, templateInputsIOTriggers, metaTriggers)
      End If

    End If

    ' The merge order is code header, parameters, template, then metadata, and GetTriggers keeps
    ' this order after Distinct.
    resultItems.AddRange(triggersMacroCode)
    resultItems.AddRange(triggersParamNames)
    resultItems.AddRange(templateTriggers)
    resultItems.AddRange(metaTriggers)

    Return (resultItems.Count > 0)
  End Function

    ''' <summary>
    ''' For each placeholder input name, a replacement entry of the Standard input type contributes
    ''' its Value as a trigger. The metadata's direct trigger keys are appended after that.
    ''' </summary>
    Friend Function TryGetMacroMetaTriggers(item As clsMacro, templateInputs As List(Of String), 
                                            ByRef resultItems As List(Of String)) as Boolean

        If resultItems Is Nothing Then resultItems = New List(Of String)

        Dim metaDataParser As clsMacroMetaDataParser = New clsMacroMetaDataParser(item, true)
        Dim macroMetadata As clsMacroMetaData = metaDataParser.GetFullMetaData()
        ' Without parsed metadata nothing is added, though a Nothing list has already been
        ' replaced by an empty one.
        If macroMetadata Is Nothing then Return False

        'check replaces whether metadata replacement contains direct triggers  
        Dim metaTriggers As List(Of String) = macroMetadata.MacroTriggerDKs
        Dim replaces As Dictionary(Of String, clsMacroReplacesMetaData) = macroMetadata.Replaces
        For Each currentTemplateInput As String In templateInputs

        
            Dim currentReplace As clsMacroReplacesMetaData = Nothing
            ' An input with no replacement entry, or with a non-Standard input type, is skipped
            ' without adding anything.
            If (replaces.TryGetValue(currentTemplateInput, currentReplace)) Then
                If (currentReplace.InputType = clsMacroReplacesMetaData.enumReplacesInputType.Standard)
                    resultItems.Add(currentReplace.Value)
                End If
            End If
        Next 'For Each currentTemplateInput As String In templateInputs

        resultItems.AddRange(metaTriggers)

        ' The count includes items the caller's list already held, so a non-empty input list
        ' always yields True.
        Return (resultItems.Count > 0)
    End Function

    ''' <summary>
    ''' Unlike the macro overload, this one appends to the caller's list, so template triggers can
    ''' be added to a list that already holds entries.
    ''' </summary>
    Friend Function TryGetTriggers(item As clsMacroVorlage, ByRef resultItems As List(Of String), Optional checkMetaTriggers As Boolean = True) As Boolean

    If resultItems Is Nothing Then resultItems = New List(Of String)

    Dim triggersMacroCode As List(Of String) = GetTriggersFromCode(item)
    Dim triggersParamNames As List(Of String) = GetTriggersFromParamNames(item)

    Dim ioTrigger As New List(Of String)
    If checkMetaTriggers Then
      Dim metaDataParser As New clsMacroTemplateMetaDataParser(item, True)
      Dim metaData As clsMacroTemplateMetaData = Nothing
      If metaDataParser.TryGetFullMetaData(metaData) AndAlso metaData IsNot Nothing Then

        For Each currentIO As clsIODKMetaData In metaData.InputDKs
          ' Only inputs that are triggers and not placeholders are taken here. Placeholder
          ' triggers are resolved through a macro's replacements instead.
          If Not currentIO.IsTrigger Then Continue For
          If currentIO.IsPlaceholder Then Continue For

          Dim sCurrentDKName As String = currentIO.SName
          If Not String.IsNullOrWhiteSpace(sCurrentDKName) Then ioTrigger.Add(sCurrentDKName)
        Next

      End If

    End If

    resultItems.AddRange(triggersMacroCode)
    resultItems.AddRange(triggersParamNames)
    resultItems.AddRange(ioTrigger)

    ' The result depends only on what this call found and ignores entries the list already held,
    ' unlike the macro overload's Count check.
    Return triggersMacroCode.Any() OrElse triggersParamNames.Any() OrElse ioTrigger.Any()
  End Function

  ''' <summary>
  ''' Gets the template io definitions which are marked as trigger.
  ''' </summary>
  ''' <param name="item">The current <see cref="clsMacroVorlage"/> used for the <see cref="clsMacro"/> to get the triggers from.</param>
  ''' <returns>A list of text values (<see cref="clsIODKMetaData.PName"/>) of io definitions defined in the template which are marked as trigger(auto invoke).</returns>
  Friend Function GetTemplateInputIOTriggerInputs(item As clsMacroVorlage) As Object

    Dim resultTemplateInputs As New List(Of String)
    Dim macroTemplateMetaDataParser As New clsMacroTemplateMetaDataParser(item, True)

    Dim macroTemplateMetaData As clsMacroTemplateMetaData = Nothing

    If macroTemplateMetaDataParser.TryGetFullMetaData(macroTemplateMetaData) AndAlso macroTemplateMetaData IsNot Nothing Then
      For Each currentIODatakey As clsIODKMetaData In macroTemplateMetaData.InputDKs
        ' This is the opposite filter to the template TryGetTriggers overload: only placeholder
        ' triggers, collected by PName rather than SName.
        If currentIODatakey.IsTrigger AndAlso currentIODatakey.IsPlaceholder Then
          resultTemplateInputs.Add(currentIODatakey.PName)
        End If
      Next

    End If

    Return resultTemplateInputs
  End Function

  Friend Function GetTriggersFromCode(item As clsMacro) As List(Of String)
    Return GetTriggersFromCode(item.MacroText)
  End Function

  Friend Function GetTriggersFromCode(item As clsMacroVorlage) As List(Of String)
    Return GetTriggersFromCode(item.MacroText)
  End Function

  ''' <summary>
  ''' Example: "'TriggerDK: B, A,,B" followed by a line feed gives "B", "A", "B" after trimming. The
  ''' duplicate is dropped and the result is sorted to A, B. A trailing carriage return before the
  ''' line feed is removed by Trim.
  ''' </summary>
  Friend Function GetTriggersFromCode(code As String) As List(Of String)

    Dim resultTriggers As New List(Of String)
    Dim foundItems As New HashSet(Of String)
    ' The prefix must be the very first characters, so leading blank lines or spaces mean no
    ' triggers are read from the code.
    If String.IsNullOrWhiteSpace(code) Then Return resultTriggers

    'Check whether start is 'TriggerDK:
    If Not code.StartsWith("'TriggerDK:") Then Return resultTriggers

    'Get first line and split the DK-Triggers
    Dim indexOf As Integer = code.IndexOf(vbLf)
    ' Code without any line feed yields nothing, even a single line that starts with the prefix.
    If indexOf = -1 Then Return resultTriggers
    Dim splitValues As String() = code.Substring(0, indexOf).
        Substring("'TriggerDK:".Length).
        Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)

    If splitValues Is Nothing OrElse splitValues.Length = 0 Then Return resultTriggers
    For Each current As String In splitValues
      Dim trimmedValue As String = current.Trim()
      If trimmedValue.Length = 0 Then Continue For
      If foundItems.Contains(trimmedValue) Then Continue For
      foundItems.Add(trimmedValue)
    Next

    ' Sorting means the output order does not follow the order written in the header.
    resultTriggers.AddRange(foundItems.OrderBy(Function(x) x))
    Return resultTriggers

  End Function

  ''' <summary>
  ''' Parameters 1 to 10 are read and blank ones skipped. Duplicate values are kept here and removed
  ''' later by GetTriggers.
  ''' </summary>
  Friend Function GetTriggersFromParamNames(item As clsMacro) As List(Of String)

    Dim resultTriggers As New List(Of String)
    For iParamNumber As Integer = 1 To 10

      Dim sCurrentParamValue As String = item.GetParamValue(iParamNumber)

      If String.IsNullOrWhiteSpace(sCurrentParamValue) Then Continue For
      resultTriggers.Add(sCurrentParamValue)

    Next

    Return resultTriggers
  End Function

  ''' <summary>
  ''' Same as the macro overload: parameters 1 to 10, with blank values skipped and duplicates kept.
  ''' </summary>
  Friend Function GetTriggersFromParamNames(item As clsMacroVorlage) As List(Of String)

    Dim resultTriggers As New List(Of String)
    For iParamNumber As Integer = 1 To 10

      Dim sCurrentParamValue As String = item.GetParamValue(iParamNumber)
      If String.IsNullOrWhiteSpace(sCurrentParamValue) Then Continue For
      resultTriggers.Add(sCurrentParamValue)

    Next

    Return resultTriggers
  End Function

#End Region

End Class
