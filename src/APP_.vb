' Exposes shared, read-only facts about the running application: its startup folder, assembly
' name, version, title, the executable's last write time, and whether another copy is running.
' UpdateDate builds its file path from Path and EXEName. A small exception type carries a reason
' message.
Option Strict Off
Option Explicit On    
Imports System.Data.OleDb
Imports System.IO
Friend Class App
	
	Public Shared ReadOnly Property Path As String
        Get
            Return Application.StartupPath
        End Get
    End Property
	
    Public Shared ReadOnly Property EXEName As String
        Get
            Return My.Application.Info.AssemblyName
        End Get
    End Property

    Public Shared ReadOnly Property Version As String
        Get
            Return My.Application.Info.Version.ToString
        End Get
    End Property

    Public Shared ReadOnly Property Title As String
        Get
            Return My.Application.Info.Title
        End Get
    End Property

	Public Shared ReadOnly Property UpdateDate As String
        Get

            Dim fle As FileInfo
            ' Assumes the executable sits in the startup folder and is named after the assembly
            ' plus ".exe".
            Dim strFileName As String = Path & "\" & EXEName & ".exe"
            fle = New FileInfo(strFileName)

            UpdateDate = Format(fle.LastWriteTime, "yyyy-MM-dd HH:mm:ss")

        End Get
    End Property

    Public Shared ReadOnly Property PrevInstance As Boolean
        Get

            Dim strEXEName As String = EXEName

            ' The current process is counted too, so only more than one match means another
            ' instance is running.
            If Process.GetProcessesByName(strEXEName).Length > 1 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

End Class

Friend Class CommException
    Inherits ApplicationException

    Public Sub New(ByVal Reason As String)
        MyBase.New(Reason)
    End Sub
End Class
