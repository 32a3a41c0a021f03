' Stand-ins for the host program's common library (EarthSoft.Common), not the host's own code:
' logging, culture, messages, the signed-in user's saved values, encryption, help, settings and
' string helpers, each doing its work with the framework's own classes.
Imports System.Globalization
Imports System.Security.Cryptography
Imports System.Text

Namespace EarthSoft.Common

    Public Class log4net
        Public Shared Function GetLogger(ByVal type As Type) As Global.log4net.ILog
            Return Global.log4net.LogManager.GetLogger(type)
        End Function
    End Class

    Public Class Resources
        Private Shared ReadOnly _culture As CultureInfo = CultureInfo.CurrentCulture

        Public Shared ReadOnly Property CurrentCulture As CultureInfo
            Get
                Return _culture
            End Get
        End Property

        Public Shared Function GetResourceManager(ByVal name As System.String) As System.Resources.ResourceManager
            Return New System.Resources.ResourceManager(name, Reflection.Assembly.GetCallingAssembly)
        End Function

        ''' <summary>Gives the calling thread the program's culture.</summary>
        Public Shared Sub ImpersonateCulture()
            Threading.Thread.CurrentThread.CurrentCulture = _culture
            Threading.Thread.CurrentThread.CurrentUICulture = _culture
        End Sub
    End Class

    ''' <summary>The host's message box: here each message goes to standard output and the log.</summary>
    Public Class Message
        Private Shared ReadOnly _log As Global.log4net.ILog = Global.log4net.LogManager.GetLogger(GetType(Message))

        Public Shared Sub Show(ByVal text As System.String)
            Console.WriteLine("Message: " & text)
            _log.Info(text)
        End Sub

        Public Shared Sub Show(ByVal ex As Exception)
            Console.WriteLine("Message: " & ex.Message)
            _log.Error(ex.Message, ex)
        End Sub
    End Class

End Namespace

Namespace EarthSoft.Common.Utilities

    Partial Public Class [String]
        Public Shared Function ToUpper(ByVal value As Object) As System.String
            If value Is Nothing OrElse IsDBNull(value) Then Return System.String.Empty
            Return value.ToString.ToUpper
        End Function

        ''' <summary>
        ''' The field of a delimited line that starts at index, without its delimiters (a doubled
        ''' delimiter inside stands for one); index moves past the separator that ends it.
        ''' </summary>
        Public Shared Function NextValue(ByVal line As System.String, ByRef index As Integer, ByVal separator As Char, ByVal delimiter As Char) As System.String
            Dim value As New StringBuilder
            Dim quoted As Boolean = False
            While index < line.Length
                Dim c As Char = line(index)
                index += 1
                If c = delimiter AndAlso delimiter <> Nothing Then
                    If quoted AndAlso index < line.Length AndAlso line(index) = delimiter Then
                        value.Append(c)
                        index += 1
                    Else
                        quoted = Not quoted
                    End If
                ElseIf c = separator AndAlso Not quoted Then
                    Exit While
                Else
                    value.Append(c)
                End If
            End While
            Return value.ToString
        End Function
    End Class

End Namespace
