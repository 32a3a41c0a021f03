' Stand-ins for what the host program's common library gives the Sign and Submit dialog
' (EarthSoft.Common), not the host's own code: the user's saved values, encryption, help, the
' working folder, the save dialog's extension, password hashing and checksums.
Imports System.Security.Cryptography
Imports System.Text

Namespace EarthSoft.Common

    ''' <summary>The signed-in user's saved values, kept in a file of the user's between runs.</summary>
    Public Class CurrentUser
        Private Shared ReadOnly _file As System.String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "EarthSoft", "CurrentUser.txt")

        Public Shared Function GetCurrentUser() As CurrentUser
            Return New CurrentUser
        End Function

        Private Function Values() As Dictionary(Of System.String, System.String)
            If Not File.Exists(_file) Then Return New Dictionary(Of System.String, System.String)
            Return File.ReadAllLines(_file).Select(Function(line) line.Split({"="c}, 2)).ToDictionary(Function(pair) pair(0), Function(pair) pair(1))
        End Function

        Public Function GetValue(ByVal key As System.String, ByVal defaultValue As System.String) As System.String
            Dim saved = Values()
            Return If(saved.ContainsKey(key), saved(key), defaultValue)
        End Function

        Public Sub SetValue(ByVal key As System.String, ByVal value As System.String)
            Dim saved = Values()
            saved(key) = value
            Directory.CreateDirectory(Path.GetDirectoryName(_file))
            File.WriteAllLines(_file, saved.Select(Function(pair) pair.Key & "=" & pair.Value))
        End Sub
    End Class

    ''' <summary>AES with a key derived from the user's and the machine's names; Base64 of the IV and the cipher text.</summary>
    Public Class Encryption
        Private Shared Function NewAes() As Aes
            Dim aes As Aes = Aes.Create
            aes.Key = New Rfc2898DeriveBytes(Environment.UserName & "@" & Environment.MachineName, Encoding.UTF8.GetBytes("EarthSoft.Common"), 1000).GetBytes(32)
            Return aes
        End Function

        Public Shared Function EncryptStringBase64(ByVal value As System.String) As System.String
            Using aes = NewAes(), encryptor = aes.CreateEncryptor
                Dim plain = Encoding.UTF8.GetBytes(value)
                Return Convert.ToBase64String(aes.IV.Concat(encryptor.TransformFinalBlock(plain, 0, plain.Length)).ToArray)
            End Using
        End Function

        Public Shared Function DecryptStringBase64(ByVal value As System.String) As System.String
            If value.Length = 0 Then Return value
            Dim bytes = Convert.FromBase64String(value)
            Using aes = NewAes()
                aes.IV = bytes.Take(16).ToArray
                Using decryptor = aes.CreateDecryptor
                    Return Encoding.UTF8.GetString(decryptor.TransformFinalBlock(bytes, 16, bytes.Length - 16))
                End Using
            End Using
        End Function
    End Class

    ''' <summary>The host's help (F1): here the help topic, the form's title, is shown as a message.</summary>
    Public Class Help
        Public Shared Sub HelpRequested(ByVal sender As Object, ByVal hlpevent As HelpEventArgs)
            Message.Show("Help: " & CType(sender, Control).Text)
            hlpevent.Handled = True
        End Sub
    End Class

    Public Class Settings
        Public Shared Function GetLocalWorkingFolder() As System.String
            Return Directory.CreateDirectory(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "EarthSoft", "Working")).FullName
        End Function
    End Class

End Namespace

Namespace EarthSoft.Common.Helpers

    Public Class SaveDialogHelper
        ''' <summary>The file name with the chosen filter's extension added when it lacks it.</summary>
        Public Shared Function AppendExtension(ByVal filter As System.String, ByVal filterIndex As Integer, ByVal fileName As System.String, ByVal defaultExt As System.String) As System.String
            Dim patterns = filter.Split("|"c)
            Dim extension As System.String = If(filterIndex >= 1 AndAlso filterIndex * 2 <= patterns.Length, Path.GetExtension(patterns(filterIndex * 2 - 1)), defaultExt)
            Return If(fileName.EndsWith(extension, StringComparison.OrdinalIgnoreCase), fileName, fileName & extension)
        End Function
    End Class

End Namespace

Namespace EarthSoft.Common.Utilities

    Partial Public Class [String]
        ''' <summary>A random salt and the SHA-256 hash of salt and password, both Base64, joined by a colon.</summary>
        Public Shared Function HashPasswordSalt(ByVal password As System.String) As System.String
            Dim salt(15) As Byte
            Using random As New RNGCryptoServiceProvider, sha As SHA256 = SHA256.Create
                random.GetBytes(salt)
                Return Convert.ToBase64String(salt) & ":" & Convert.ToBase64String(sha.ComputeHash(salt.Concat(Encoding.UTF8.GetBytes(password)).ToArray))
            End Using
        End Function
    End Class

    ''' <summary>The MD5 checksum of a whole stream, in hexadecimal.</summary>
    Public Class Checksum
        Private ReadOnly _value As System.String

        Public Sub New(ByVal stream As Stream)
            stream.Position = 0
            Using md5 As MD5 = MD5.Create
                _value = BitConverter.ToString(md5.ComputeHash(stream)).Replace("-", "")
            End Using
        End Sub

        Public Overrides Function ToString() As System.String
            Return _value
        End Function
    End Class

End Namespace
