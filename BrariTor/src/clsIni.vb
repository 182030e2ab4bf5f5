''' <summary>
''' Reads and writes a Windows style INI file: [Section] lines followed by Key=Value lines. Section
''' and key names match without regard to case.
''' </summary>
Public Class clsIni

    Private FileName As String = ""
    Private Sections As New OrderedDictionary(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Reads the file by opening it directly; False when it can't be read.
    ''' </summary>
    Public Function LoadFile(ByVal pFile As String, ByVal pMsg As Boolean) As Boolean
        Dim lSection As OrderedDictionary = Nothing
        Dim lLine As String
        Dim lPos As Integer

        Sections.Clear()
        FileName = pFile
        Try
            For Each lLine In IO.File.ReadAllLines(pFile)
                lLine = Trim(lLine)
                lPos = InStr(lLine, "=")
                If Left(lLine, 1) = "[" And Right(lLine, 1) = "]" Then
                    lSection = New OrderedDictionary(StringComparer.OrdinalIgnoreCase)
                    Sections(Mid(lLine, 2, Len(lLine) - 2)) = lSection
                ElseIf lPos > 1 And lSection IsNot Nothing Then
                    lSection(Trim(Left(lLine, lPos - 1))) = Trim(Mid(lLine, lPos + 1))
                End If
            Next
        Catch ex As Exception
            If pMsg Then MsgBox("Unable to load " & pFile & ": " & ex.Message)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Returns pDefault when the section has no such key, and "NOT FOUND" when the section itself
    ''' is missing or nothing is loaded.
    ''' </summary>
    Public Function Find(ByVal pSection As String, ByVal pKey As String, ByVal pDefault As String, ByVal pMsg As Boolean) As String
        Dim lSection As OrderedDictionary = Sections(pSection)

        If lSection IsNot Nothing AndAlso lSection.Contains(pKey) Then Return lSection(pKey)
        If pMsg Then MsgBox("Unable to find [" & pSection & "] " & pKey & " in " & FileName)
        If lSection Is Nothing Then Return "NOT FOUND"
        Return pDefault
    End Function

    Public Sub Change(ByVal pSection As String, ByVal pKey As String, ByVal pValue As String)
        If Not Sections.Contains(pSection) Then Sections(pSection) = New OrderedDictionary(StringComparer.OrdinalIgnoreCase)
        Sections(pSection)(pKey) = pValue
    End Sub

    ''' <summary>
    ''' Writes every section back in its order; "" saves to the file that was loaded.
    ''' </summary>
    Public Sub Save(ByVal pFile As String)
        Dim lSection, lEntry As DictionaryEntry

        If pFile = "" Then pFile = FileName
        Using lWriter As New IO.StreamWriter(pFile, False)
            For Each lSection In Sections
                lWriter.WriteLine("[" & lSection.Key & "]")
                For Each lEntry In lSection.Value
                    lWriter.WriteLine(lEntry.Key & "=" & lEntry.Value)
                Next
                lWriter.WriteLine()
            Next
        End Using
    End Sub

End Class
