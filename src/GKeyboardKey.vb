
''' <summary>
''' Builds, once, a dictionary of on-screen keyboard keys indexed by key name, each holding a
''' "U+XXXX" code point string and a display label. The shared constructor splits a fixed name list
''' and creates one instance per name. The private constructor gives named keys such as Delete,
''' Space or CapsLock fixed code points and labels from the message domain, and treats every other
''' name as a single character standing for itself. Callers only read the shared instances through
''' the two lookup methods.
''' </summary>
Public Class GKeyboardKey
  Private Enum ELabel
    EDelete = 0
    EClear = 1
    ESpace = 2
    EBackSpace = 3
    ECapsLock = 4
    EDecimal = 5
  End Enum

  ''' <summary>
  ''' Filled only by the shared constructor and keyed by Key, so a repeated name in the list would
  ''' make Add throw during type initialization.
  ''' </summary>
  Shared _gKeyboardKeys As Dictionary(Of String, GKeyboardKey) = New Dictionary(Of String, GKeyboardKey)
  Shared Sub New()
    ' Names are separated by " ## " rather than a single space, so punctuation and quote
    ' characters stay whole; the space key itself is listed by name as "Space".
    Dim allKeys As String() = ("" &
      "0 ## " &
      "1 ## " &
      "2 ## " &
      "3 ## " &
      "4 ## " &
      "5 ## " &
      "6 ## " &
      "7 ## " &
      "8 ## " &
      "9 ## " &
      "- ## " &
      "+ ## " &
      "* ## " &
      "/ ## " &
      "a ## " &
      "b ## " &
      "c ## " &
      "d ## " &
      "e ## " &
      "f ## " &
      "g ## " &
      "h ## " &
      "i ## " &
      "j ## " &
      "k ## " &
      "l ## " &
      "m ## " &
      "n ## " &
      "o ## " &
      "p ## " &
      "q ## " &
      "r ## " &
      "s ## " &
      "t ## " &
      "u ## " &
      "v ## " &
      "w ## " &
      "x ## " &
      "y ## " &
      "z ## " &
      "@ ## " &
      "LowerThan ## " &
      "GreaterThan ## " &
      ". ## " &
      ", ## " &
      "? ## " &
      "! ## " &
      "_ ## " &
      "# ## " &
      "( ## " &
      ") ## " &
      "[ ## " &
      "] ## " &
      "LeftCurlyBracket ## " &
      "RightCurlyBracket ## " &
      "\ ## " &
      "= ## " &
      "| ## " &
      "µ ## " &
      "€ ## " &
      "$ ## " &
      "£ ## " &
      "% ## " &
      ": ## " &
      "; ## " &
      "& ## " &
      "' ## " &
      """ ## " &
      "â ## " &
      "ê ## " &
      "î ## " &
      "ô ## " &
      "û ## " &
      "ï ## " &
      "à ## " &
      "è ## " &
      "ù ## " &
      "é ## " &
      "ç ## " &
      "Delete ## " &
      "Clear ## " &
      "Space ## " &
      "BackSpace ## " &
      "CapsLock ## " &
      "Decimal").Split(New String() {" ## "}, StringSplitOptions.RemoveEmptyEntries)
    For Each key As String In allKeys
      If Not String.IsNullOrEmpty(key) Then
        Dim gKey As GKeyboardKey = New GKeyboardKey(key)
        _gKeyboardKeys.Add(gKey.Key, gKey)
      End If
    Next
  End Sub

  Private _unicodeKey As String
  Private _key As String
  Private _label As String

  Private Sub New(ByVal key As String)
    Me._key = key
    Select Case Me.Key
      Case "Delete"
        _unicodeKey = "U+007F"
        ' Labels come from message domain EGBDGKeyboardKey, indexed by ELabel, so ELabel values must
        ' stay aligned with that domain's entries.
        _label = GGlobal.MMessage.FindMessage(EGBDomain.EGBDGKeyboardKey, ELabel.EDelete)

      Case "Clear"
        _unicodeKey = "U+239A"
        _label = GGlobal.MMessage.FindMessage(EGBDomain.EGBDGKeyboardKey, ELabel.EClear)

      Case "Space"
        ' AscW of a space is 32, which X4 formats as "0020", giving "U+0020".
        _unicodeKey = "U+" & AscW(" "c).ToString("X4")
        _label = GGlobal.MMessage.FindMessage(EGBDomain.EGBDGKeyboardKey, ELabel.ESpace)
      Case "BackSpace"
        _unicodeKey = "U+0008"
        _label = GGlobal.MMessage.FindMessage(EGBDomain.EGBDGKeyboardKey, ELabel.EBackSpace)

      Case "CapsLock"
        _unicodeKey = "U+21EA"
        _label = GGlobal.MMessage.FindMessage(EGBDomain.EGBDGKeyboardKey, ELabel.ECapsLock)

      Case "Decimal"
        _unicodeKey = "U+002E"
        _label = GGlobal.MMessage.FindMessage(EGBDomain.EGBDGKeyboardKey, ELabel.EDecimal)

      ' The bracket and comparison keys are listed by name, but take the code point and label of
      ' the symbol itself, so LowerThan gives "U+003C" with label "<".
      Case "LeftCurlyBracket"
        _unicodeKey = "U+" & AscW("{"c).ToString("X4")
        _label = "{"

      Case "RightCurlyBracket"
        _unicodeKey = "U+" & AscW("}"c).ToString("X4")
        _label = "}"

      Case "LowerThan"
        _unicodeKey = "U+" & AscW("<"c).ToString("X4")
        _label = "<"

      Case "GreaterThan"
        _unicodeKey = "U+" & AscW(">"c).ToString("X4")
        _label = ">"

      Case Else
        ' Every other name is one character; AscW reads its first character, so "é" gives "U+00E9"
        ' and the label is the character itself.
        _unicodeKey = "U+" & AscW(Key).ToString("X4")
        _label = Key
    End Select
  End Sub

  Public ReadOnly Property UnicodeKey As String
    Get
      Return Me._unicodeKey
    End Get
  End Property

  Public ReadOnly Property Key As String
    Get
      Return Me._key
    End Get
  End Property

  Public ReadOnly Property Label As String
    Get
      Return Me._label
    End Get
  End Property

  ''' <summary>
  ''' Matching uses the exact, case-sensitive key name; an unknown name returns Nothing instead of
  ''' throwing.
  ''' </summary>
  Public Shared Function GetKeyboardKeyFromKey(key As String) As GKeyboardKey
    If _gKeyboardKeys.ContainsKey(key) Then Return _gKeyboardKeys(key)
    Return Nothing
  End Function

  ''' <summary>
  ''' Returns a new list on each call, so callers can change it without touching the shared
  ''' dictionary.
  ''' </summary>
  Public Shared Function GetAllKeyboardKeys() As List(Of GKeyboardKey)
    Return New List(Of GKeyboardKey)(_gKeyboardKeys.Values)
  End Function
End Class
