' Turns backslash escape sequences in an array of strings into real control characters, writing
' back into the same array. Process picks a block size from the array length and hands each block
' start to RemovePostgreEscapeSequences in turn. A line that contains a backslash but no double
' backslash is fixed with plain String.Replace calls. A line that contains a double backslash is
' scanned character by character, so an escaped backslash is never read as the start of another
' escape.
Namespace Database.Definitions
  Friend Class PgEscapeRemover


    ''' <summary>
    ''' Backspace, form feed, line feed, carriage return, tab and vertical tab, written one by one
    ''' by the scanner path.
    ''' </summary>
    Private Shared ReadOnly cb As Char = Convert.ToChar(&H8)
    Private Shared ReadOnly cf As Char = Convert.ToChar(&HC)
    Private Shared ReadOnly cn As Char = Convert.ToChar(&HA)
    Private Shared ReadOnly cr As Char = Convert.ToChar(&HD)
    Private Shared ReadOnly ct As Char = Convert.ToChar(&H9)
    Private Shared ReadOnly cv As Char = Convert.ToChar(&HB)

    ''' <summary>
    ''' The same control characters as one-character strings, for the String.Replace path.
    ''' </summary>
    Private Shared ReadOnly strb As String = Convert.ToChar(&H8)
    Private Shared ReadOnly strf As String = Convert.ToChar(&HC)
    Private Shared ReadOnly strn As String = Convert.ToChar(&HA)
    Private Shared ReadOnly strr As String = Convert.ToChar(&HD)
    Private Shared ReadOnly strt As String = Convert.ToChar(&H9)
    Private Shared ReadOnly strv As String = Convert.ToChar(&HB)


    Friend InputList() As String
    Friend OutputList() As String
    Friend ColumnCount As Integer
    Friend CurrentStep As Integer
    ''' <summary>
    ''' OutputList points at the InputList array itself, so the caller's array is rewritten in
    ''' place. Example: 250 lines use step 100, giving blocks 0-99, 100-199 and 200-249; an empty
    ''' array gives no blocks.
    ''' </summary>
    Friend Sub Process()
      'Inicializamos el OutputList
      Me.OutputList = Me.InputList
      Dim iniciosBloque As List(Of Integer) = New List(Of Integer)

      If Me.InputList.Length < 100 Then
        Me.CurrentStep = 10
      ElseIf Me.InputList.Length < 1000 Then
        Me.CurrentStep = 100
      ElseIf Me.InputList.Length < 10000 Then
        Me.CurrentStep = 1000
      ElseIf Me.InputList.Length < 100000 Then
        Me.CurrentStep = 5000
      Else
        ' From 100000 lines up, the step is a tenth of the length, which gives about ten blocks.
        Me.CurrentStep = CInt(Me.InputList.Length / 10)
      End If

      For i = 0 To (Me.InputList.Length - 1) Step Me.CurrentStep
        iniciosBloque.Add(i)
      Next

      For Each inicioBloque As Integer In iniciosBloque
        RemovePostgreEscapeSequences(inicioBloque)
      Next


    End Sub

    ''' <summary>
    ''' Handles up to CurrentStep lines from _LineaDesde, clamped to the last index.
    ''' </summary>
    Private Sub RemovePostgreEscapeSequences(_LineaDesde As Integer)



      Dim _Output() As String = Me.OutputList

      For i = _LineaDesde To Math.Min(_LineaDesde + (Me.CurrentStep - 1), Me.InputList.Length - 1)
        If _Output(i).IndexOf("\"c) <> -1 Then 'Aqui hay un caso que solo contiene una barra inversa pero no escapa las comillas


          'Mirar en _Output(i) si hay dobles barras invertidas\\, caso contrario ejecutar


          If _Output(i).Contains("\\") = False Then
            ' With no escaped backslash, each escape pair can be replaced directly; \N is left
            ' alone on this path.
            If _Output(i).IndexOf("\b") <> -1 Then
              _Output(i) = _Output(i).Replace("\b", PgEscapeRemover.strb)
            End If
            'Formfeed character
            If _Output(i).IndexOf("\f") <> -1 Then
              _Output(i) = _Output(i).Replace("\f", PgEscapeRemover.strf)
            End If
            'Saltos de linea
            If _Output(i).IndexOf("\n") <> -1 Then
              _Output(i) = _Output(i).Replace("\n", PgEscapeRemover.strn)
            End If
            If _Output(i).IndexOf("\r") <> -1 Then
              _Output(i) = _Output(i).Replace("\r", PgEscapeRemover.strr)
            End If
            'TABS
            If _Output(i).IndexOf("\t") <> -1 Then
              _Output(i) = _Output(i).Replace("\t", PgEscapeRemover.strt)
            End If
            If _Output(i).IndexOf("\v") <> -1 Then
              _Output(i) = _Output(i).Replace("\v", PgEscapeRemover.strv)
            End If
          Else 'Tiene doble barra : Caso 2
            ' Here a direct Replace would read \\n as a backslash plus a newline, so the scanner
            ' remembers a pending backslash: a\\nb comes out as a\nb, with a real backslash
            ' followed by the letter n.
            Dim leaveNext As Boolean = False
            ' Sized one past the input length; the output never grows, since each pair yields at
            ' most one character.
            Dim chars(_Output(i).Length) As Char
            Dim outLength As Integer = 0

            For pos = 0 To _Output(i).Length - 1
              Select Case _Output(i)(pos)
                ' A second backslash outputs one literal backslash; a first one is held back and
                ' not output.
                Case "\"c
                  If leaveNext = True Then
                    chars(outLength) = _Output(i)(pos)
                    outLength += 1
                    leaveNext = False
                  Else
                    leaveNext = True
                  End If
                Case "b"c
                  If leaveNext Then
                    chars(outLength) = PgEscapeRemover.cb
                    outLength += 1
                    leaveNext = False
                  Else
                    chars(outLength) = _Output(i)(pos)
                    outLength += 1
                  End If
                Case "f"c
                  If leaveNext Then
                    chars(outLength) = PgEscapeRemover.cf
                    outLength += 1
                    leaveNext = False
                  Else
                    chars(outLength) = _Output(i)(pos)
                    outLength += 1
                  End If
                ' A held backslash followed by N drops both characters.
                Case "N"c
                  If leaveNext Then
                    leaveNext = False
                  Else
                    chars(outLength) = _Output(i)(pos)
                    outLength += 1
                  End If
                Case "n"c
                  If leaveNext Then
                    chars(outLength) = PgEscapeRemover.cn
                    outLength += 1
                    leaveNext = False
                  Else
                    chars(outLength) = _Output(i)(pos)
                    outLength += 1
                  End If
                Case "r"c
                  If leaveNext Then
                    chars(outLength) = PgEscapeRemover.cr
                    outLength += 1
                    leaveNext = False
                  Else
                    chars(outLength) = _Output(i)(pos)
                    outLength += 1
                  End If
                Case "t"c
                  If leaveNext Then
                    chars(outLength) = PgEscapeRemover.ct
                    outLength += 1
                    leaveNext = False
                  Else
                    chars(outLength) = _Output(i)(pos)
                    outLength += 1
                  End If
                Case "v"c
                  If leaveNext Then
                    chars(outLength) = PgEscapeRemover.cv
                    outLength += 1
                    leaveNext = False
                  Else
                    chars(outLength) = _Output(i)(pos)
                    outLength += 1
                  End If
                ' Any other character is copied; a held backslash before it is dropped, and so is
                ' a backslash at the end of the line.
                Case Else
                  chars(outLength) = _Output(i)(pos)
                  outLength += 1
                  leaveNext = False
              End Select
            Next

            _Output(i) = New String(chars, 0, outLength)
          End If
        End If
      Next
    End Sub

    Public Sub New(_lista As String())
      Me.InputList = _lista
    End Sub

  End Class
End Namespace
