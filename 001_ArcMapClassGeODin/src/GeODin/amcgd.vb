' Parses a multi-line licence text, split on vbCrLf, into a value for a property grid. The first
' line supplies the build through a "label: word" regex, the second line the dongle and the fourth
' line an edition name. Lines that start with a dash serve as module names when no edition is
' found. ocLicence keeps the raw text and works out Key, Modules, Level and Version again on every
' read, while Build and Dongle are fixed at construction. ocLicenceTypConverter lets the grid
' expand the structure, and the Browsable(False) members stay hidden. Option Compare Text makes
' the Split, Replace and StrComp calls compare as text.
Option Compare Text

Imports System.Globalization

Namespace GeODin

<ComponentModel.TypeConverter(GetType(ocLicenceTypConverter))>
Public Structure ocLicence
  ''' <summary>
  ''' Raw licence text with lines separated by vbCrLf. The text constructor sets it to an empty
  ''' string when it receives null or empty input.
  ''' </summary>
  Private _LicenceInfo As String
  Private _Build As String
  Private _Dongle As String

  <ComponentModel.Browsable(False)>
  Public ReadOnly Property Key() As String
    Get
      Return Casual(_LicenceInfo, vbCrLf)
    End Get
  End Property
  Public ReadOnly Property Build() As String
    Get
      Return _Build
    End Get
  End Property
  Public ReadOnly Property Dongle() As String
    Get
      Return _Dongle
    End Get
  End Property
  Public ReadOnly Property Modules() As String
    Get
      Return extractModulesToString(_LicenceInfo)
    End Get
  End Property
  <ComponentModel.Browsable(False)>
  Public ReadOnly Property Level() As List(Of String)
    Get
      Return extractModules(_LicenceInfo)
    End Get
  End Property
  <ComponentModel.Browsable(False)>
  Public ReadOnly Property Version() As String
    Get
      Return String.Format("Build: {0}; Modules: {1}", _Build, Modules)
    End Get
  End Property

  ''' <summary>
  ''' Null or empty text gives an empty info and dongle, and the build then comes from
  ''' GeODin.Registry.getBuild instead of the text. Otherwise build and dongle are parsed once here
  ''' and never refreshed.
  ''' </summary>
  Public Sub New(aLicenceInfo As String)
    If String.IsNullOrEmpty(aLicenceInfo) Then
      _LicenceInfo = ""
      _Build = GeODin.Registry.getBuild
      _Dongle = ""
    Else
      _LicenceInfo = aLicenceInfo
      _build = extractBuild(aLicenceInfo)
      _Dongle = extractDongle(aLicenceInfo)
    End If
  End Sub

  Public Overrides Function ToString() As String
    Return Replace(_LicenceInfo, vbCrLf, ",")
  End Function

  ''' <summary>
  ''' Starts matching at index 1 and takes the second regex match from there, so the word after the
  ''' second "label: word" pair is used. Without that match it falls back to the second
  ''' Delimiter-separated piece, trimmed, and the chosen text is reversed by StrReverse. IIf
  ''' evaluates both branches, so input with no second piece throws and returns an empty string even
  ''' when the regex matched. Null input ends the same way.
  ''' </summary>
  Friend Shared Function Casual(Expression As String, Optional Delimiter As String = " ") As String
    Dim lResult As String
    Try
      Dim Regex = New Text.RegularExpressions.Regex("([.^:]*):(\s*)(?<val>\w+)")
      Dim Match = Regex.Match(Expression, 1).NextMatch
      lResult = StrReverse(IIf(Match.Success, Match.Groups("val").Value, Split(Expression, Delimiter)(1).ToString.Trim))
    Catch ex As Exception
      lResult = ""
    End Try
    Return lResult
  End Function

  ''' <summary>
  ''' GeODin-Buildnummer
  ''' </summary>
  ''' <param name="aLicenceInfo">komplette Lizenz-Info.</param>
  ''' <returns></returns>
  ''' <remarks>Format: [Z00000_DDMMMyy]</remarks>
  Friend Shared Function extractBuild(aLicenceInfo As String) As String
    Dim lResult As String = ""
    If Not String.IsNullOrEmpty(aLicenceInfo) Then
      Dim lLines = Split(aLicenceInfo, vbCrLf)
      If lLines.Length > 0 Then
        ' Finds the first colon, skips the whitespace after it and captures the word characters
        ' that follow, stopping at the first space or punctuation. For example, "Build:
        ' Z00000_DDMMMyy" yields "Z00000_DDMMMyy". Only the first line is searched.
        Dim lMatch As Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(lLines(0), "([.^:]*):(\s*)(?<val>\w+)", Text.RegularExpressions.RegexOptions.IgnoreCase)
        If lMatch.Success Then lResult = lMatch.Groups("val").Value
      End If
    End If
    Return lResult
  End Function

  ''' <summary>
  ''' Kopierschutz-Kodierung
  ''' </summary>
  ''' <param name="aLicenceInfo">komplette Lizenz-Info.</param>
  ''' <returns>Dongle</returns>
  ''' <remarks>Format: [P123-4567:ABCDEF]</remarks>
  Friend Shared Function extractDongle(aLicenceInfo As String) As String
    Dim lResult As String = ""
    If Not String.IsNullOrEmpty(aLicenceInfo) Then
      Dim lLines = Split(aLicenceInfo, vbCrLf)
      If lLines.Length > 1 Then
        ' Same pattern, applied to the second line only, so text with a single line gives an empty
        ' dongle.
        Dim lMatch As Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(lLines(1), "([.^:]*):(\s*)(?<val>\w+)", Text.RegularExpressions.RegexOptions.IgnoreCase)
        If lMatch.Success Then lResult = lMatch.Groups("val").Value
      End If
    End If
    Return lResult
  End Function

  ''' <summary>
  ''' Module-Ebene
  ''' </summary>
  ''' <param name="aLicenceInfo">komplette Lizenz-Info.</param>
  ''' <returns></returns>
  ''' <remarks>Format:
  '''
  '''Essentiel :
  '''- Programm-Basis
  '''- P2
  '''- Container</remarks>
  Friend Shared Function extractModules(aLicenceInfo As String) As List(Of String)
    Dim lResult As New List(Of String)
    If Not String.IsNullOrEmpty(aLicenceInfo) Then
      Dim lLines = Split(aLicenceInfo, vbCrLf)
      ' The edition name is looked for only on the fourth line, at index 3.
      If lLines.Length > 3 Then
        ' Alternation binds more loosely than the anchors. ^ applies only to Essentials and $ only
        ' to Portail, so Essentiel, Professional and Portal match anywhere in the line. Only the
        ' first hit is added.
        Dim lMatch As Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(lLines(3), "^Essentials|Essentiel|Professional|Portal|Portail$", Text.RegularExpressions.RegexOptions.Compiled Or Text.RegularExpressions.RegexOptions.Multiline Or Text.RegularExpressions.RegexOptions.IgnoreCase)
        If lMatch.Success Then lResult.Add(lMatch.Value)
      End If
      ' When no edition is found, every dash-prefixed line becomes a module. For example, "\n-
      ' Programm-Basis\r" yields "Programm-Basis", because the character class stops at the
      ' carriage return. A dash on the very first line is not picked up, since the pattern needs a
      ' newline before it.
      If lResult.LongCount = 0 Then
        ' Fallback-Test
        Dim lMatch As Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(aLicenceInfo, "(?:(\n-\s*)(?<val>[-/ \w]+))", Text.RegularExpressions.RegexOptions.Compiled Or Text.RegularExpressions.RegexOptions.IgnoreCase)
        While lMatch.Success
          lResult.Add(lMatch.Groups("val").Value)
          lMatch = lMatch.NextMatch
        End While
      End If
    End If

    Return lResult
  End Function

  ''' <summary>
  ''' Runs only the dash-list scan, without the edition check on the fourth line.
  ''' </summary>
  Friend Shared Function extractModules_01(aLicenceInfo As String) As List(Of String)
    Dim lResult As New List(Of String)
    If Not String.IsNullOrEmpty(aLicenceInfo) Then
      Dim lMatch As Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(aLicenceInfo, "(?:(\n-\s*)(?<val>[-/ \w]+))", Text.RegularExpressions.RegexOptions.Compiled Or Text.RegularExpressions.RegexOptions.IgnoreCase)
      While lMatch.Success
        lResult.Add(lMatch.Groups("val").Value)
        lMatch = lMatch.NextMatch
      End While
    End If
    Return lResult
  End Function

  Friend Shared Function extractModulesToString(aLicenceInfo As String) As String
    Dim lResult As String
    If String.IsNullOrEmpty(aLicenceInfo) Then
      lResult = ""
    Else
      ' Comma-joined form of extractModules, used by Modules and so inside Version.
      lResult = String.Join(", ", extractModules(aLicenceInfo).ToArray)
    End If
    Return lResult
  End Function

  Friend Shared Function BuildComp(aBuild1 As String, aBuild2 As String) As Integer
    ' Expects one word character, three digits, two month digits and two year digits. The
    ' replacement drops the letter and reorders the rest to number, year, month, so "A1230519"
    ' becomes "1231905". The match is not anchored, so any text around it stays in the compared
    ' string.
    Dim aPattern = "(?<cz>\w{1})(?<no>\d{3})(?<mm>\d{2})(?<yy>\d{2})"
    Dim aReplacement = "${no}${yy}${mm}"
    If Not System.Text.RegularExpressions.Regex.Match(aBuild1, aPattern, Text.RegularExpressions.RegexOptions.IgnoreCase).Success Then
      Throw New ArgumentException(String.Format("Argument aBuild1 »{0}« ist keine GeODin-Buildnummer!", aBuild1))
    ElseIf Not System.Text.RegularExpressions.Regex.Match(aBuild2, aPattern, Text.RegularExpressions.RegexOptions.IgnoreCase).Success Then
      Throw New ArgumentException(String.Format("Argument aBuild2 »{0}« ist keine GeODin-Buildnummer!", aBuild2))
    Else
      ' StrComp returns -1, 0 or 1 for the two rewritten strings, ordering first by the
      ' three-digit number.
      Return StrComp(System.Text.RegularExpressions.Regex.Replace(aBuild1, aPattern, aReplacement), System.Text.RegularExpressions.Regex.Replace(aBuild2, aPattern, aReplacement))
    End If
  End Function
End Structure

Public Class ocLicenceTypConverter
  Inherits ComponentModel.ExpandableObjectConverter

  Public Overloads Overrides Function CanConvertFrom(context As ComponentModel.ITypeDescriptorContext, sourceType As Type) As Boolean
    Return MyBase.CanConvertFrom(context, sourceType)
  End Function

  Public Overloads Overrides Function CanConvertTo(context As ComponentModel.ITypeDescriptorContext, destinationType As Type) As Boolean
    ' Reporting that ocLicence is a valid target lets ConvertTo below handle that destination
    ' type.
    If destinationType Is GetType(ocLicence) Then
      Return True
    End If
    Return MyBase.CanConvertTo(context, destinationType)
  End Function

  Public Overloads Overrides Function ConvertFrom(context As ComponentModel.ITypeDescriptorContext, culture As Globalization.CultureInfo, value As Object) As Object
    Try
      ' value is converted to String implicitly. Any failure while building the licence is handed
      ' to the base converter.
      Return New ocLicence(value)
    Catch ex As Exception
      Return MyBase.ConvertFrom(context, culture, value)
    End Try
  End Function

  Public Overloads Overrides Function ConvertTo(context As ComponentModel.ITypeDescriptorContext, culture As Globalization.CultureInfo, value As Object, destinationType As Type) As Object
    Dim lLicence As ocLicence
    If destinationType Is GetType(ocLicence) AndAlso TypeOf value Is ocLicence Then
      lLicence = value
      ' The {0} placeholder supplies the comma separator, so the result reads "Build: X, Dongle:
      ' Y, Modules: A, B".
      Return String.Format("Build: {1}{0} Dongle: {2}{0} Modules: {3}", ",", lLicence.Build, lLicence.Dongle, lLicence.Modules)
    End If
    Return MyBase.ConvertTo(context, culture, value, destinationType)
  End Function

End Class

End Namespace
