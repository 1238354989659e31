' Runs schema XAML text through a fixed chain of substitutions: viewer-version conditional blocks,
' caller-supplied find/replace pairs, the user tag, SDK references, inlining of SimonDK values,
' and finally include handling, which builds the result. ReplaceAll drives the chain in that
' order. It catches failures, logs them and returns the text as far as it got. Data-konfig and
' schema lookups go through the shared cache, and names missing from it are either recorded in an
' error list or added as temporary data-konfigs. Callers read that error list and clear it through
' the interface methods.
Imports System.Text.RegularExpressions
Imports SiMon.CSharp

Partial Public MustInherit Class XamlReplacer
    Implements IXamlReplacer

#Region "Fields"
    ''' <summary>
    ''' Version of the running assembly; ReplaceAll passes it as the current version when deciding
    ''' which viewer-version blocks to keep.
    ''' </summary>
    Protected ReadOnly _Version As System.Version = modAssembly.GetAssemblyVersion()
    ''' <summary> Cache for getting Schemas for each Viewer </summary>
    Protected ReadOnly _Cache As clsCacheBase
    ''' <summary>
    ''' Collects messages across calls until ClearErrorMessages runs; GetErrorMessages hands out
    ''' this same list instance, so caller changes to it affect the replacer.
    ''' </summary>
    Protected ReadOnly _ErrorMessages As New List(Of String)

    Protected ReadOnly _UserTag As String = ""
    Protected ReadOnly _DebuggerVersion As Boolean

#End Region ' Fields

#Region "Constructors"

    ''' <summary>
    ''' Recommended constructor. </summary>
    ''' <param name="cache"> Cache or database which has access to all SchemaName and SchemaContent. </param>
    Public Sub New(cache As clsCacheBase, userTag As String, Optional showDebugInformation As Boolean = False)
        _Cache = cache
        _UserTag = userTag
        _DebuggerVersion = showDebugInformation
    End Sub

#End Region ' Constructors

#Region "Interface"

    ''' <summary>
    ''' Returns Replace Result for all SimonDks, Sdks, Versions and Schemas. </summary>
    ''' <param name="isCacheable"> If 1 SchemaRaw and SchemaCurrent = SchemaXAML, else SchemaRaw = SchemaXAML and SchemaCurrent = Empty string. </param>
    Public Function ReplaceAll(inputS As String, isCacheable As Integer, Optional replaceTagArray As String() = Nothing) As ReplaceResult
        ' Kept outside the Try so the fallback result at the end can carry the text produced by
        ' the steps that succeeded before the failure.
        Dim currentString As String = inputS
        Try
            If currentString Is Nothing Then
                ' Nothing input gives an empty result instead of an exception; blank text still
                ' runs the chain, where ReplaceReplaceTags turns it into "".
                Return ReplaceResult.Empty
            End If
            ' The order matters. Version blocks are resolved first, so tags inside hidden branches
            ' are dropped rather than substituted. Replace pairs run before the $USERTAG$, SDK and
            ' SimonDK passes, so replacement values may themselves contain those tags.
            currentString = ReplaceVersionTags(currentString, _Version)
            currentString = ReplaceReplaceTags(currentString, replaceTagArray)
            currentString = ReplaceUserTag(currentString)
            currentString = ReplaceSDKs(currentString)
            currentString = ReplaceSimonDKs(currentString)
            ' Only this last step produces the ReplaceResult; every earlier step just transforms
            ' the string.
            Return ReplaceIncludes(currentString, isCacheable, replaceTagArray)
        Catch ex As Exception
            LogError(ex, True)
        End Try
        ' Reached only after an exception: the partly processed text is wrapped with Nothing as
        ' the third argument.
        Return New ReplaceResult(currentString, isCacheable, Nothing)
    End Function

    Public Function GetErrorMessages() As List(Of String) Implements IXamlReplacer.GetErrorMessages
        Return _ErrorMessages
    End Function

    Public Sub ClearErrorMessages() Implements IXamlReplacer.ClearErrorMessages
        _ErrorMessages.Clear()
    End Sub
#End Region ' Interface

#Region "local functions"

    ''' <summary> might be interpreted as Schemaname, DK: Schemaname or as normal string. </summary>
    ''' <param name="schemaSName"> can be a readme-File or just a string of XAML</param>
    ''' <returns></returns>
    Friend Function ReplaceCachedSchema(schemaSName As String, maybeStatic As Integer, replaceTagArray As String()) As ReplaceResult

        ' Blank names return an empty result without any logging. Otherwise the lookup is an
        ' exact, case-sensitive match on sName, and the first match wins if names repeat.
        If String.IsNullOrWhiteSpace(schemaSName) Then Return ReplaceResult.Empty
        'CachedSchema
        Dim cachedSchema = _Cache.CachedSchemaXAML.FirstOrDefault(Function(x) x.sName IsNot Nothing AndAlso x.sName.Equals(schemaSName))
        If cachedSchema IsNot Nothing Then
            ' The cached XAML goes through the whole ReplaceAll chain again, so replacement
            ' recurses for every schema fetched this way.
            Return ReplaceAll(cachedSchema.bXAML, maybeStatic, replaceTagArray)
        Else
            ' An unknown schema is reported twice, in the error list and in the info log, and
            ' yields an empty result.
            Dim msg = String.Format("Schema {0} does not exist.", schemaSName)
            _ErrorMessages.Add(msg)
            LogInfo(msg, True)
            Return ReplaceResult.Empty
        End If
    End Function

    ''' <summary>
    ''' Back Compatibility </summary>
    ''' <param name="schemaSName">replace whole schema with XAML stored in datakonfig with name schemaSName</param>
    ''' <returns></returns>
    Friend Function HandleDKAsNewSchema(schemaSName As String, replaceTagArray As String()) As ReplaceResult
        'new DK
        If String.IsNullOrWhiteSpace(schemaSName) Then Return ReplaceResult.Empty

        ' Forces isCacheable to 0 for every result of this path, no matter what the caller's
        ' schema would use.
        Dim maybeStatic = 0 ' old dks are always dynamic
        ' Removes every "DK:" occurrence, not just a leading prefix; e.g. "DK:Pump1" becomes
        ' "Pump1".
        schemaSName = schemaSName.Replace("DK:", "")

        'DK
        AddToDataKCollIfNotExists(schemaSName)

        Dim dkOut As clsDataKonfig = Nothing
        If _Cache.NewDKCacheDictionary Is Nothing Then Return ReplaceResult.Empty

        ' The data-konfig's LastValue is treated as XAML and run through ReplaceAll; a name absent
        ' from NewDKCacheDictionary gives an empty result.
        If _Cache.NewDKCacheDictionary.TryGetValue(schemaSName, dkOut) Then
            Return ReplaceAll(dkOut.LastValue, maybeStatic, replaceTagArray)
        End If
        Return ReplaceResult.Empty
    End Function

    ''' <summary>
    ''' Static-ness can only be lost, never regained: (1,1) gives 1, (1,0) gives 0, (0,1) gives 0.
    ''' </summary>
    Public Shared Function SetStaticVariable(oldValue As Integer, newValue As Integer) As Integer
        If oldValue <> 0 Then Return newValue
        Return 0
    End Function

#End Region ' Local Functions

#Region "Public Functions"

    Public Function ReplaceSimonDKs(inputS As String) As String
        Dim outString As String = ""

        Try
            ' Matches "$|SimonDK:name|$", where name is letters, digits, spaces and _#$%@.-
            ' characters. For example, "$|SimonDK:Temp.1|$" becomes the LastValue of Temp.1,
            ' looked up first in NewDKCacheDictionary and then in NewDKCacheDictionaryX.
            Dim myRegex = New Regex("\$\|SimonDK:([_ A-Za-z0-9#$%@\.\-]+)\|\$")
            Dim evaluator As New MatchEvaluator(
                Function(match As Match) As String
                    If match.Groups.Count > 1 Then
                        Dim key = match.Groups(1).Value
                        Dim outDK As clsDataKonfig = Nothing
                        ' When neither dictionary has the key, the bare name without its $| |$
                        ' delimiters is left in the text.
                        Dim outStr = key
                        If _Cache.NewDKCacheDictionary.TryGetValue(key, outDK) _
                            OrElse _Cache.NewDKCacheDictionaryX.TryGetValue(key, outDK) Then
                            outStr = outDK.LastValue
                        End If
                        Return outStr
                    Else
                        Return "[@xNetViewerDkNotFound]"
                    End If
                End Function)

            outString = myRegex.Replace(inputS, evaluator)
        Catch ex As Exception
            LogError(ex, True)
        End Try

        Return outString
    End Function

    ''' <summary> replace all '[SDK:' substrings with '['. </summary>
    ''' <param name="inputS"> substring. </param>
    Public Function ReplaceSDKs(inputS As String) As String
        Dim outString As String = ""

        Try
            ' Matches "[SDK:name]" with the same name characters; only existence in either
            ' dictionary is checked, so "[SDK:Pump1]" becomes "[Pump1]" and is not inlined, while
            ' an unknown name becomes "[@xNetViewerDkNotFound]".
            Dim myRegex = New Regex("\[SDK:([_ A-Za-z0-9#$%@\.\-]+)\]")
            Dim evaluator As New MatchEvaluator(
                Function(match As Match) As String
                    If match.Groups.Count > 1 Then
                        Dim key = match.Groups(1).Value
                        If _Cache.NewDKCacheDictionary.ContainsKey(key) _
                            OrElse _Cache.NewDKCacheDictionaryX.ContainsKey(key) Then
                            Return String.Format("[{0}]", key)
                        Else
                            Return "[@xNetViewerDkNotFound]"
                        End If
                    Else
                        Return "[@xNetViewerDkNotFound]"
                    End If
                End Function)

            outString = myRegex.Replace(inputS, evaluator)
        Catch ex As Exception
            LogError(ex, True)
        End Try

        Return outString
    End Function

    ''' <summary> replaces all '@VERSION' substrings and the corresponding closing parenthesis </summary>
    ''' <param name="currentVersion"> Only versions between startVersion and endVersion will be included in final string. </param>
    ''' <param name="inputS"> substring. </param>
    Public Function ReplaceVersionTags(inputS As String, currentVersion As Version) As String
        Dim outString As String = ""

        Try
            'was modifiziert : ([<>=][=]*)
            Dim myRegex = New Regex("(\<\!--\s*\@VIEWERVERSION ([<>!=]=?)?(\d+\.\d+(\.\d+)?)(!)?\s*([\s\S]*?)@VIEWERVERSION\s*-->(((?:(?!\<\!--\s*\@VIEWERVERSION)[\S\s])*)<!-- @VIEWERVERSION ELSE -->)?)")
            ' $1: ganzer match
            ' $2: operator
            ' $3: Version
            ' $4: optional third version part
            ' $5: !
            ' $6: Inhalt
            ' $7: Inhalt else including the ELSE tag
            ' $8: Inhalt else
            Dim evaluator As New MatchEvaluator(
                Function(match As Match) As String
                    Dim matchGroups = match.Groups

                    ' This pattern has eight capture groups plus the whole match, so the count is
                    ' 9; the check guards against later edits to the pattern.
                    If matchGroups.Count <> 9 Then
                        Return "<!-- invalid group count when trying to match -->"
                    End If
                    Dim groupVersionOperator = matchGroups(2)
                    Dim groupVersion = matchGroups(3)
                    Dim groupOptParts = matchGroups(4)
                    Dim groupWarning = matchGroups(5)
                    Dim groupContentTag = matchGroups(6)
                    Dim groupContentElse = matchGroups(7)
                    ' Else content is trimmed, so surrounding whitespace and line breaks around it
                    ' are dropped.
                    Dim elseContent = matchGroups(8).Value?.Trim()

                    ' A third part widens the comparison to build level; "2.1" compares only major
                    ' and minor, while "2.1.3" also compares the build.
                    Dim hasThirdVersionPart = Not String.IsNullOrWhiteSpace(groupOptParts.Value)
                    ' A trailing "!" after the version asks for a visible wrong-version box
                    ' instead of the else content.
                    Dim useWarning As Boolean = Not String.IsNullOrWhiteSpace(groupWarning.Value) AndAlso groupWarning.Value.Equals("!")

                    Dim hasElseContent As Boolean = Not String.IsNullOrWhiteSpace(groupContentElse.Value)

                    Dim markerVersion As System.Version = Nothing
                    ' Version components too large for an Int32 make parsing fail; the whole block
                    ' is then replaced by a marker comment.
                    If Not System.Version.TryParse(groupVersion.Value, markerVersion) Then
                        Return "<!-- invalid version string -->"
                    End If

                    Dim numberOfSignificantVersionParts As Integer = 2
                    If hasThirdVersionPart Then numberOfSignificantVersionParts = 3

                    ' Without an operator the block is kept when the current version is at or
                    ' above the marker; with current 2.3, a 2.2 block is kept and a 2.4 block is
                    ' hidden.
                    Dim compareOperator = VersionCompareOperator.GreaterOrEqual
                    Dim parsedOperator = groupVersionOperator.Value.GetVersionCompareOperator()
                    If parsedOperator.HasValue Then compareOperator = parsedOperator.Value

                    ' When kept, only the inner content survives: the markers and any else part
                    ' are removed.
                    If CheckVersions(currentVersion, markerVersion, compareOperator, numberOfSignificantVersionParts) Then  'semantic version comparison
                        'replace
                        Return groupContentTag.Value
                    Else
                        'hide
                        If useWarning Then
                            ' The warning takes precedence: with "!" the else content is discarded
                            ' even if present.
                            Return CreateWrongVersionContainer(currentVersion, markerVersion, compareOperator)
                        Else
                            ' no warning: show the else content if there is one
                            Return If(hasElseContent, elseContent, "")
                        End If
                    End If
                End Function)

            outString = myRegex.Replace(inputS, evaluator)
        Catch ex As Exception
            LogError(ex, True)
        End Try

        Return outString
    End Function

    ''' <summary> replaces all '@PLATFORM' substrings and the corresponding closing parenthesis </summary>
    ''' <param name="platformTag"> Tag of current platform </param>
    ''' <param name="inputS"> substring. </param>
    Public Function ReplacePlatformTags(inputS As String, platformTag As String) As String
        Dim outString As String = ""

        Try
            ' Matches "<!-- @PLATFORM Name content @PLATFORM -->", with a letters-only name.
            ' Because the final ">" is optional, "@PLATFORM --" also closes a block. Matching
            ' content is kept without its markers, and every other platform's block is removed.
            Dim myRegex = New Regex("(\<\!--\s*\@PLATFORM ([A-Za-z]+)([\s\S]*?)@PLATFORM -->?)")
            ' $1: ganzer match
            ' $2: Platform
            ' $3: Inhalt
            Dim evaluator As New MatchEvaluator(
                Function(match As Match) As String
                    Dim matchGroups As GroupCollection = match.Groups

                    Dim groupPlatform = matchGroups(2).Value
                    Dim groupContent = matchGroups(3).Value

                    ' Comparison ignores case, so platformTag "Android" keeps a block tagged
                    ' "ANDROID".
                    If platformTag.Equals(groupPlatform, StringComparison.InvariantCultureIgnoreCase) Then
                        Return groupContent
                    Else
                        Return ""
                    End If
                End Function)

            outString = myRegex.Replace(inputS, evaluator)
        Catch ex As Exception
            LogError(ex, True)
        End Try

        Return outString
    End Function
#End Region ' Public Functions

    Friend Function ReplaceUserTag(schemaString As String) As String Implements IXamlReplacer.ReplaceUserTag
        ' Exact, case-sensitive token; every occurrence is replaced by the user tag given to the
        ' constructor.
        If schemaString.Contains("$USERTAG$") Then
            schemaString = schemaString.Replace("$USERTAG$", _UserTag)
        End If

        Return schemaString
    End Function


#Region "Replace Tags"

    Public Function ReplaceReplaceTags(newSchemaString As String, replaceTagArray() As String) As String

        ' Whitespace-only schema text is discarded as "".
        If String.IsNullOrWhiteSpace(newSchemaString) Then Return ""
        If replaceTagArray Is Nothing OrElse replaceTagArray.Length <= 0 Then Return newSchemaString

        ' The array is read as find/replace pairs. {"a","b","c","d"} replaces a with b and then c
        ' with d, and later pairs also act on text produced by earlier ones. A trailing odd
        ' element is ignored: with length 3, i becomes 3 and the loop stops.
        Dim i As Integer = 1
        While replaceTagArray.Length >= i + 1
            newSchemaString = newSchemaString.Replace(replaceTagArray(i - 1), replaceTagArray(i))
            i += 2
        End While

        Return newSchemaString

    End Function
#End Region ' Replace Tags

#Region "helper functions"

    ''' <summary> add new datakonfig if it does not exist. </summary>
    ''' <param name="sName"> DK sName. adds new DK if not exists</param>
    Friend Function AddToDataKCollIfNotExists(sName As String) As clsDataKonfig

        Dim newDK As clsDataKonfig = Nothing
        Try
            If String.IsNullOrEmpty(sName) Then Return Nothing
            ' For a name missing from NewDKCacheDictionary, a fresh clsDataKonfig is added only if
            ' its ID comes out positive. Otherwise a numeric placeholder with value "0" is created
            ' through AddTempDataKonfig and returned at once.
            If Not _Cache.NewDKCacheDictionary.TryGetValue(sName, newDK) Then
                newDK = New clsDataKonfig()
                If newDK.ID > 0 Then
                    _Cache.DKCacheAdd(newDK, False)
                Else
                    'DK doesn't exist
                    newDK = AddTempDataKonfig(sName, sName, "0", clsDataKonfig.DataKonfigTyp._Numeric)
                    Return newDK ' nothing to set ToRefresh on
                End If
            End If
            ' Found or newly cached data-konfigs are flagged for refresh; the temporary
            ' placeholder keeps ToRefresh 0 as set by AddTempDataKonfig.
            newDK.ToRefresh = 1
        Catch ex As Exception
            LogError(ex, True)
        End Try
        Return newDK
    End Function

    ''' <summary> erzeugt ein temporäres NetViewer-Datakonfig bei Bedarf (z.B. NetViewerVisible, NetViewerEnabled, UserMode </summary>
    Friend Function AddTempDataKonfig(Bez As String, sName As String, Value As String, Optional valtyp As clsDataKonfig.DataKonfigTyp = clsDataKonfig.DataKonfigTyp._nix) As clsDataKonfig

        Dim dk As New clsDataKonfig
        Try
            dk.bez = Bez
            ' A negative ID, so these entries never pass the ID > 0 test used when adding real
            ' data-konfigs.
            dk.ID = -999
            dk.sName = sName
            dk.ToRefresh = 0
            dk.history = 0
            ' Value is parsed by type: _Bool expects an integer text such as "1", and _nix is
            ' stored as text of type _String. A parse failure is logged, skips the cache add and
            ' returns Nothing. Types not listed leave valuetyp unset, but the entry is still
            ' added.
            Select Case valtyp
                Case clsDataKonfig.DataKonfigTyp._Bool
                    dk.lastvaluebool(True, 1) = Integer.Parse(Value)
                    dk.valuetyp = clsDataKonfig.DataKonfigTyp._Bool
                Case clsDataKonfig.DataKonfigTyp._Integer
                    dk.lastvalueint(True, 1) = Long.Parse(Value)
                    dk.valuetyp = clsDataKonfig.DataKonfigTyp._Integer
                Case clsDataKonfig.DataKonfigTyp._nix
                    dk.lastvaluetext(True, 1) = Value
                    dk.valuetyp = clsDataKonfig.DataKonfigTyp._String
                Case clsDataKonfig.DataKonfigTyp._Numeric
                    dk.lastvaluenumeric(True, 1) = Double.Parse(Value)
                    dk.valuetyp = clsDataKonfig.DataKonfigTyp._Numeric
                Case clsDataKonfig.DataKonfigTyp._String
                    dk.lastvaluetext(True, 1) = Value
                    dk.valuetyp = clsDataKonfig.DataKonfigTyp._String
                Case clsDataKonfig.DataKonfigTyp._XAML
                    dk.lastvaluetext(True, 1) = Value
                    dk.valuetyp = clsDataKonfig.DataKonfigTyp._XAML
                Case clsDataKonfig.DataKonfigTyp._DateTime
                    dk.lastvaluedatetime(True, 1) = DateTime.Parse(Value)
                    dk.valuetyp = clsDataKonfig.DataKonfigTyp._DateTime
            End Select
            _Cache.DKCacheAdd(dk, False)
        Catch ex As Exception
            LogError(ex, True)
            Return Nothing
        End Try

        Return dk

    End Function
#End Region ' End region

#Region "static functions"
    ''' <summary>
    ''' Compares v1 against v2 using only the first significantParts components; an operator not
    ''' listed returns False, which hides the block.
    ''' </summary>
    Friend Shared Function CheckVersions(v1 As System.Version, v2 As System.Version, op As VersionCompareOperator, significantParts As Integer) As Boolean
        Select Case op
            Case VersionCompareOperator.Equal
                Return v1.IsEqualTo(v2, significantParts)
            Case VersionCompareOperator.NotEqual
                Return v1.IsNotEqualTo(v2, significantParts)
            Case VersionCompareOperator.Greater
                Return v1.IsGreaterThan(v2, significantParts)
            Case VersionCompareOperator.GreaterOrEqual
                Return v1.IsGreaterOrEqualThan(v2, significantParts)
            Case VersionCompareOperator.Less
                Return v1.IsLessThan(v2, significantParts)
            Case VersionCompareOperator.LessOrEqual
                Return v1.IsLessOrEqualThan(v2, significantParts)
            Case Else
                Return False
        End Select
    End Function

    Friend Shared Function CreateWrongVersionContainer(currentVersion As Version, requiredVersion As Version, Optional compareOperator As VersionCompareOperator = VersionCompareOperator.GreaterOrEqual) As String
        ' Only the first operator string is shown in the "Required:" line, and an empty prefix is
        ' used when there is none.
        Dim opString As String() = compareOperator.GetVersionOperator()
        Dim op As String = If(opString?.Length > 0, opString(0), "")
        ' Doubled braces emit literal { } for the DynamicResource markup; the MahApps brush
        ' resources must be available where this XAML is loaded.
        Return $"<!-- autogenerated control -->
<Border
            Margin=""5""
            Background=""{{DynamicResource MahApps.Brushes.ThemeBackground}}""
            BorderBrush=""{{DynamicResource MahApps.Brushes.Accent}}""
            BorderThickness=""2""
            CornerRadius=""5"">
            <StackPanel HorizontalAlignment=""Center"" VerticalAlignment=""Center"">
                <TextBlock FontWeight=""bold"" Text=""Wrong version"" Foreground=""{{DynamicResource MahApps.Brushes.IdealForeground}}""/>
                <TextBlock Text=""Required: {op}{requiredVersion}"" Foreground=""{{DynamicResource MahApps.Brushes.IdealForeground}}"" />
                <TextBlock Text=""Current: {currentVersion}"" Foreground=""{{DynamicResource MahApps.Brushes.IdealForeground}}"" />
            </StackPanel>
        </Border>"
    End Function
#End Region
End Class
