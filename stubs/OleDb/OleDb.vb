' Stands in for the ACE OLE DB text driver (Provider=Microsoft.ACE.OLEDB.12.0), a Windows DLL:
' it reads a delimited text file described by schema.ini, as far as the program uses it.

Namespace OleDb

    Public Class OleDbConnection

        ''' <summary>
        ''' The folder of the text files: the Data Source, the current folder when it is empty.
        ''' </summary>
        Friend ReadOnly Folder As String
        ''' <summary>
        ''' The code page of CharacterSet= in the Extended Properties, else the system ANSI code page.
        ''' </summary>
        Friend ReadOnly Kodowanie As Encoding

        Public Sub New(ByVal ConnectionString As String)
            Dim _Wlasciwosci As New Common.DbConnectionStringBuilder With {.ConnectionString = ConnectionString}
            Dim _Zrodlo As Object = "", _Rozszerzone As Object = ""
            _Wlasciwosci.TryGetValue("Data Source", _Zrodlo)
            _Wlasciwosci.TryGetValue("Extended Properties", _Rozszerzone)
            Folder = If(_Zrodlo & "" = "", ".", _Zrodlo.ToString)
            Dim _CharacterSet As Match = Regex.Match(_Rozszerzone & "", "(^|;)\s*CharacterSet\s*=\s*(\d+)", RegexOptions.IgnoreCase)
            Kodowanie = If(_CharacterSet.Success, Encoding.GetEncoding(CInt(_CharacterSet.Groups(2).Value)), Encoding.Default)
        End Sub

        Public Sub Open()
            If Not Directory.Exists(Folder) Then Throw New DirectoryNotFoundException("Nie znaleziono folderu: " & Folder)
        End Sub

        Public Sub Close()
        End Sub

        Public Sub Dispose()
        End Sub

    End Class

    Public Class OleDbCommand

        Friend ReadOnly CommandText As String
        Friend ReadOnly Connection As OleDbConnection

        Public Sub New(ByVal CommandText As String, ByVal Connection As OleDbConnection)
            Me.CommandText = CommandText
            Me.Connection = Connection
        End Sub

        Public Sub Dispose()
        End Sub

    End Class

    Public Class OleDbDataAdapter

        Private ReadOnly _Polecenie As OleDbCommand

        Public Sub New(ByVal SelectCommand As OleDbCommand)
            _Polecenie = SelectCommand
        End Sub

        ''' <summary>
        ''' Runs SELECT [TOP n] * FROM [file] and adds the rows, every value a String and an empty
        ''' field DBNull, to the table, with any columns that it lacks. Returns the rows added.
        ''' </summary>
        Public Function Fill(ByVal Tabela As DataTable) As Integer
            Dim _Select As Match = Regex.Match(_Polecenie.CommandText, "^\s*SELECT\s+(TOP\s+(\d+)\s+)?\*\s+FROM\s+\[([^\]]+)\]\s*$", RegexOptions.IgnoreCase)
            If Not _Select.Success Then Throw New NotSupportedException("Nieobsługiwane polecenie: " & _Polecenie.CommandText)
            Dim _Limit As Integer = If(_Select.Groups(2).Success, CInt(_Select.Groups(2).Value), Integer.MaxValue)
            Dim _Plik As String = _Select.Groups(3).Value
            Dim _Folder As String = _Polecenie.Connection.Folder

            ' The section of schema.ini named after the file.
            Dim _Schemat As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Dim _Sekcja As String = Nothing
            For Each _Linia In File.ReadAllLines(Path.Combine(_Folder, "schema.ini"))
                _Linia = _Linia.Trim
                If _Linia.StartsWith("[") Then
                    _Sekcja = _Linia.Trim("["c, "]"c)
                ElseIf String.Equals(_Sekcja, _Plik, StringComparison.OrdinalIgnoreCase) AndAlso _Linia.Contains("=") Then
                    _Schemat(_Linia.Substring(0, _Linia.IndexOf("=")).Trim) = _Linia.Substring(_Linia.IndexOf("=") + 1).Trim
                End If
            Next
            If _Schemat.Count = 0 Then Throw New InvalidDataException("Brak sekcji [" & _Plik & "] w schema.ini")

            Dim _Separator As Char = ","c
            Dim _Format As Match = Regex.Match(If(_Schemat.ContainsKey("Format"), _Schemat("Format"), ""), "^Delimited\((.)\)$", RegexOptions.IgnoreCase)
            If _Format.Success Then _Separator = _Format.Groups(1).Value(0)
            Dim _Kolumny As New List(Of String)
            Do While _Schemat.ContainsKey("Col" & (_Kolumny.Count + 1))
                _Kolumny.Add(_Schemat("Col" & (_Kolumny.Count + 1)).Split(" "c)(0))
            Loop
            For Each _Kolumna In _Kolumny
                If Not Tabela.Columns.Contains(_Kolumna) Then Tabela.Columns.Add(_Kolumna, GetType(String))
            Next

            Dim _Tekst As String
            Using _Czytnik As New StreamReader(Path.Combine(_Folder, _Plik), _Polecenie.Connection.Kodowanie)
                _Tekst = _Czytnik.ReadToEnd
            End Using
            Dim _Wiersze As New List(Of String)(_Tekst.Split(ChrW(10)))
            If _Schemat.ContainsKey("ColNameHeader") AndAlso _Schemat("ColNameHeader").ToUpper = "TRUE" Then _Wiersze.RemoveAt(0)

            Dim _Dodane As Integer = 0
            For Each _Wiersz In _Wiersze
                If _Dodane >= _Limit Then Exit For
                _Wiersz = _Wiersz.TrimEnd(ChrW(13))
                If _Wiersz.Trim = "" Then Continue For
                Dim _Pola() As String = _Wiersz.Split(_Separator)
                Dim _Rekord As DataRow = Tabela.NewRow
                For i As Integer = 0 To _Kolumny.Count - 1
                    _Rekord(_Kolumny(i)) = If(i < _Pola.Length AndAlso _Pola(i) <> "", CObj(_Pola(i)), DBNull.Value)
                Next
                Tabela.Rows.Add(_Rekord)
                _Dodane += 1
            Next
            Return _Dodane
        End Function

        Public Sub Dispose()
        End Sub

    End Class

End Namespace
