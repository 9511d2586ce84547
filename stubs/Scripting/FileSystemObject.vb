' Stands in for the Windows Scripting Runtime's FileSystemObject, which CreateObject cannot reach
' away from Windows (there is no COM). CreateObject("Scripting.FileSystemObject") finds this class
' by its ProgId. Only the members the library calls exist; they read the file for real.
Imports System.IO
Imports System.Runtime.InteropServices

Namespace Global.Scripting

    <ProgId("Scripting.FileSystemObject")>
    Public Class FileSystemObject
        Public Function GetFile(ByVal FilePath As String) As File
            Return New File(FilePath)
        End Function
    End Class

    Public Class File
        Private ReadOnly ls_path As String

        Public Sub New(ByVal FilePath As String)
            ls_path = FilePath
        End Sub

        ''' <summary>IOMode 1 (ForReading) and the default format are all the library asks for.</summary>
        Public Function OpenAsTextStream(ByVal IOMode As Integer, ByVal Format As Integer) As TextStream
            Return New TextStream(New StreamReader(ls_path, True))
        End Function
    End Class

    Public Class TextStream
        Private ReadOnly lo_reader As StreamReader

        Public Sub New(ByVal reader As StreamReader)
            lo_reader = reader
        End Sub

        Public Function ReadAll() As String
            Return lo_reader.ReadToEnd()
        End Function

        Public Sub Close()
            lo_reader.Close()
        End Sub
    End Class

End Namespace
