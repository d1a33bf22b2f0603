Option Explicit On

''' <summary>
''' Reads a character-separated text file into a two-dimensional string array.
''' </summary>
Public Class CSVParser
    ''' <summary>
    ''' Returns "" or an error text. Row 0 of sArr is the header line, sArr(row, column) is
    ''' zero-based, with as many columns as the longest line; missing cells stay Nothing. A
    ''' separator of Nothing means ",".
    ''' </summary>
    Public Function ReadArr(ByVal szFile As String, ByRef sArr(,) As String, ByVal szSeparator As String) As String
        Dim szLines() As String
        Dim szCells()() As String
        Dim lCols As Integer
        Dim i As Integer, j As Integer

        If Len(szSeparator) = 0 Then szSeparator = ","
        If Not IO.File.Exists(szFile) Then Return "File not found: " & szFile
        Try
            szLines = IO.File.ReadAllLines(szFile)
        Catch ex As Exception
            Return "Cannot read " & szFile & ": " & ex.Message
        End Try
        ' trailing empty lines are no rows
        i = UBound(szLines)
        Do While i >= 0 AndAlso Len(Trim(szLines(i))) = 0
            i -= 1
        Loop
        If i < 0 Then Return "File is empty: " & szFile
        ReDim szCells(i)
        For j = 0 To i
            szCells(j) = Split(szLines(j), szSeparator)
            If szCells(j).Length > lCols Then lCols = szCells(j).Length
        Next
        ReDim sArr(i, lCols - 1)
        For i = 0 To UBound(szCells)
            For j = 0 To UBound(szCells(i))
                sArr(i, j) = Trim(szCells(i)(j))
            Next
        Next
        ReadArr = ""
    End Function
End Class
