Imports System.ComponentModel

Namespace UpdateDetail
    ' One file of the update feed; Status holds what the window shows for it (a brush there).
    Public Class C_UpdateFile
        Implements INotifyPropertyChanged

        Private _status As Object

        Public Property Version As Integer
        Public Property FileName As String
        Public Property DestinationPath As String = ""
        Public Property DownloadURL As String

        Public Property Status As Object
            Get
                Return _status
            End Get
            Set(value As Object)
                _status = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Status)))
            End Set
        End Property

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    End Class

    ' The feed document: its version and the files of every version.
    Public Class C_UpdateInfo
        Public Property Version As Integer
        Public Property Files As List(Of C_UpdateFile)
    End Class
End Namespace
