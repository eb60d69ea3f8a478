Imports System.Drawing
Imports System.Drawing.Design
Imports System.ComponentModel


''' <summary>
''' Options shown in a property grid. The attributes set the German labels, groups and help texts
''' there.
''' </summary>
Public Class BaseIdentifyOptions
  ''' <summary>
  ''' Each field backs one property below, and each setter stores its value unchecked, so zero and
  ''' negative numbers are kept as given.
  ''' </summary>
  Private _IDFormShow As Boolean
  Private _IDDefaultLayer As Integer
  Private _IDTolerance As Integer
  Private _FlashColor As Color
  Private _FlashDelay As Integer
  Private _FlashTimes As Integer

  Sub New()
    ' FlashColor is the only value set here: opaque red, as the three-argument FromArgb uses
    ' alpha 255. The rest start at 0 or False.
    FlashColor = Color.FromArgb(255, 0, 0)
  End Sub


  <DisplayName("Fenster anzeigen"), Category("Identify"), Description("Identify-Fenster beim Aktivieren des Tools anzeigen.")>
  Public Property IDFormShow() As Boolean
    Get
      Return _IDFormShow
    End Get
    Set(ByVal Value As Boolean)
      _IDFormShow = Value
    End Set
  End Property

  ''' <summary>
  ''' The default layer is held as a plain Integer, and nothing here checks it against any list of
  ''' layers.
  ''' </summary>
  <DisplayName("Standard-GeODin-Layer"), Category("Identify"), Description("Standard-GeODin-Layer definieren.")>
  Public Property IDDefaultLayer() As Integer
    Get
      Return _IDDefaultLayer
    End Get
    Set(ByVal Value As Integer)
      _IDDefaultLayer = Value
    End Set
  End Property

  <DisplayName("Auswahltoleranz"), Category("Identify"), Description("Auswahltoleranz von ArcMap")>
  Public Property IDTolerance() As Integer
    Get
      Return _IDTolerance
    End Get
    Set(ByVal Value As Integer)
      _IDTolerance = Value
    End Set
  End Property

  ''' <summary>
  ''' The TypeConverter attribute makes the property grid use RgbColorCoverter to turn this Color
  ''' into text and back. The Editor attribute makes the grid open RgbColorEditor as the
  ''' UITypeEditor when the value is edited.
  ''' </summary>
  <DisplayName("Farbe"), Category("Flash"), Description("Symbol- und Linienfarbe definieren.")>
  <TypeConverter(GetType(RgbColorCoverter))>
  <Editor(GetType(RgbColorEditor), GetType(UITypeEditor))>
  Public Property FlashColor() As System.Drawing.Color
    Get
      Return _FlashColor
    End Get
    Set(ByVal Value As System.Drawing.Color)
      _FlashColor = Value
    End Set
  End Property

  ''' <summary>
  ''' Unlike FlashColor, this value gets no start value in the constructor, so it stays 0
  ''' milliseconds until something sets it.
  ''' </summary>
  <DisplayName("Wartezeit"), Category("Flash"), Description("Zeit zwischen dem Aufblinken definieren (in Millisekunden).")>
  Public Property FlashDelay() As Integer
    Get
      Return _FlashDelay
    End Get
    Set(ByVal Value As Integer)
      _FlashDelay = Value
    End Set
  End Property

  ''' <summary>
  ''' The count also starts at 0, and the class sets no lower or upper limit on it.
  ''' </summary>
  <DisplayName("Anzahl"), Category("Flash"), Description("Anzahl des Aufblinkens definieren.")>
  Public Property FlashTimes() As Integer
    Get
      Return _FlashTimes
    End Get
    Set(ByVal Value As Integer)
      _FlashTimes = Value
    End Set
  End Property
End Class
