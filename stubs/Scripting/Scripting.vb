' Stands in for the COM objects Scripting.FileSystemObject, its TextStream, and Scripting.Dictionary (made by CreateObject through the ProgIds).
Imports System.IO
Imports System.Runtime.InteropServices

Namespace Scripting

    <ProgId("Scripting.FileSystemObject")>
    Public Class FileSystemObject

        ' A destination ending in a path separator is a folder: the file keeps its name there.
        Public Sub CopyFile(ByVal Source As String, ByVal Destination As String, Optional ByVal OverWriteFiles As Boolean = True)
            ' Wildcards in Source are not expanded here, unlike FileSystemObject, which copies
            ' every matching file.
            If Destination.EndsWith("\") OrElse Destination.EndsWith("/") Then Destination &= Path.GetFileName(Source)
            File.Copy(Source, Destination, OverWriteFiles)
        End Sub

        Public Sub DeleteFile(ByVal FileSpec As String, Optional ByVal Force As Boolean = False)
            If Not File.Exists(FileSpec) Then Throw New FileNotFoundException("File not found", FileSpec)
            If Force Then File.SetAttributes(FileSpec, FileAttributes.Normal)
            File.Delete(FileSpec)
        End Sub

        ' IOMode 1 reads, 2 writes, 8 appends.
        Public Function OpenTextFile(ByVal FileName As String, Optional ByVal IOMode As Integer = 1, Optional ByVal Create As Boolean = False) As TextStream
            If IOMode = 1 Then Return New TextStream(New StreamReader(FileName, Text.Encoding.Default))
            If Not Create AndAlso Not File.Exists(FileName) Then Throw New FileNotFoundException("File not found", FileName)
            ' Writes UTF-8 here, as CreateTextFile does, while FileSystemObject writes in the
            ' system ANSI code page unless its Format argument asks for Unicode.
            Return New TextStream(New StreamWriter(FileName, IOMode = 8, New Text.UTF8Encoding(False)))
        End Function

        Public Function CreateTextFile(ByVal FileName As String, Optional ByVal Overwrite As Boolean = True) As TextStream
            If Not Overwrite AndAlso File.Exists(FileName) Then Throw New IOException("File already exists")
            Return New TextStream(New StreamWriter(FileName, False, New Text.UTF8Encoding(False)))
        End Function
    End Class

    Public Class TextStream
        Private ReadOnly m_Reader As StreamReader
        Private ReadOnly m_Writer As StreamWriter

        Friend Sub New(ByVal Reader As StreamReader)
            m_Reader = Reader
        End Sub

        Friend Sub New(ByVal Writer As StreamWriter)
            m_Writer = Writer
        End Sub

        Public ReadOnly Property AtEndOfStream As Boolean
            Get
                Return m_Reader.Peek() < 0
            End Get
        End Property

        Public Function ReadLine() As String
            Return m_Reader.ReadLine()
        End Function

        Public Sub WriteLine(Optional ByVal Text As String = "")
            m_Writer.Write(Text & vbCrLf)
        End Sub

        Public Sub Close()
            If m_Reader IsNot Nothing Then m_Reader.Close()
            If m_Writer IsNot Nothing Then m_Writer.Close()
        End Sub
    End Class

    ' Keys keep the order they were added in; reading a missing Item adds it, empty.
    <ProgId("Scripting.Dictionary")>
    Public Class Dictionary
        Private ReadOnly m_Keys As New List(Of Object)
        Private ReadOnly m_Items As New Generic.Dictionary(Of Object, Object)

        Public Sub Add(ByVal Key As Object, ByVal Item As Object)
            m_Items.Add(Key, Item)
            m_Keys.Add(Key)
        End Sub

        Public Function Exists(ByVal Key As Object) As Boolean
            Return m_Items.ContainsKey(Key)
        End Function

        Default Public Property Item(ByVal Key As Object) As Object
            Get
                If Not m_Items.ContainsKey(Key) Then Add(Key, Nothing)
                Return m_Items(Key)
            End Get
            Set(ByVal value As Object)
                If Not m_Items.ContainsKey(Key) Then Add(Key, value) Else m_Items(Key) = value
            End Set
        End Property

        Public Function Keys() As Object()
            Return m_Keys.ToArray()
        End Function
    End Class

End Namespace
