' Declarations only, so that the build passes; the readers, the database and the submission
' server issues make them work.
Namespace EarthSoft.enterprise.earthsoft.com
    Public Class edpSubmit
        Public Property Credentials As System.Net.ICredentials
        Public Function authenticateUser(ByVal user As System.String, ByVal password As System.String) As System.String
            Throw New NotImplementedException
        End Function
        Public Sub sendBytes(ByVal sessionId As System.String, ByVal offset As Integer, ByVal count As Integer, ByVal bytes As Byte())
            Throw New NotImplementedException
        End Sub
        Public Sub sendBytesFinal(ByVal sessionId As System.String, ByVal zipName As System.String, ByVal checksum As System.String)
            Throw New NotImplementedException
        End Sub
    End Class
End Namespace

Namespace EarthSoft.EDP
    Partial Public Class EddFormatDefinition
        Public Function SignAndSave(ByVal fileName As System.String, ByVal user As System.String, ByVal passwordHash As System.String, ByVal dateFormat As System.String, ByVal timeFormat As System.String) As Boolean
            Throw New NotImplementedException
        End Function
        Public Function SignAndSave(ByVal stream As Stream, ByVal user As System.String, ByVal passwordHash As System.String, ByVal dateFormat As System.String, ByVal timeFormat As System.String) As Boolean
            Throw New NotImplementedException
        End Function
    End Class
    Partial Public Class EddCustomHandler
        Public Function CreateEDPSubmit(ByVal url As System.String) As EarthSoft.enterprise.earthsoft.com.edpSubmit
            Throw New NotImplementedException
        End Function
    End Class
End Namespace

Namespace EarthSoft.Common
    Public Class CurrentUser
        Public Shared Function GetCurrentUser() As CurrentUser
            Throw New NotImplementedException
        End Function
        Public Function GetValue(ByVal key As System.String, ByVal defaultValue As System.String) As System.String
            Throw New NotImplementedException
        End Function
        Public Sub SetValue(ByVal key As System.String, ByVal value As System.String)
            Throw New NotImplementedException
        End Sub
    End Class
    Public Class Encryption
        Public Shared Function EncryptStringBase64(ByVal value As System.String) As System.String
            Throw New NotImplementedException
        End Function
        Public Shared Function DecryptStringBase64(ByVal value As System.String) As System.String
            Throw New NotImplementedException
        End Function
    End Class
    Public Class Help
        Public Shared Sub HelpRequested(ByVal sender As Object, ByVal hlpevent As HelpEventArgs)
        End Sub
    End Class
    Public Class Settings
        Public Shared Function GetLocalWorkingFolder() As System.String
            Throw New NotImplementedException
        End Function
    End Class
End Namespace

Namespace EarthSoft.Common.Helpers
    Public Class SaveDialogHelper
        Public Shared Function AppendExtension(ByVal filter As System.String, ByVal filterIndex As Integer, ByVal fileName As System.String, ByVal defaultExt As System.String) As System.String
            Throw New NotImplementedException
        End Function
    End Class
End Namespace

Namespace EarthSoft.Common.Utilities
    Partial Public Class [String]
        Public Shared Function HashPasswordSalt(ByVal password As System.String) As System.String
            Throw New NotImplementedException
        End Function
    End Class
    Public Class Checksum
        Public Sub New(ByVal stream As Stream)
        End Sub
    End Class
End Namespace

Namespace Infragistics.Win.UltraWinStatusBar
    Public Enum PanelStyle
        Text
        ProgressBar
    End Enum
    Public Class UltraStatusPanel
        Public Property Key As System.String
        Public Property Width As Integer
        Public Property MinWidth As Integer
        Public Property Style As PanelStyle
        Public Property Visible As Boolean
        Public Property Text As System.String
        Public ReadOnly Property ProgressBarInfo As New ProgressBar
    End Class
    Public Class UltraStatusBar
        Inherits Control
        Implements System.ComponentModel.ISupportInitialize
        Public ReadOnly Property Panels As New Panels
        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        End Sub
    End Class
    Public Class Panels
        Inherits System.Collections.ObjectModel.KeyedCollection(Of System.String, UltraStatusPanel)
        Protected Overrides Function GetKeyForItem(ByVal item As UltraStatusPanel) As System.String
            Return item.Key
        End Function
        Public Sub AddRange(ByVal panels As UltraStatusPanel())
            For Each panel In panels
                Add(panel)
            Next
        End Sub
    End Class
End Namespace
