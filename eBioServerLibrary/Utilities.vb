Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Web.UI.HtmlControls

Namespace Utilities

    ''' <summary>Reversible, deterministic encryption of stored passwords.</summary>
    Public Class EncryptPassword
        ''' <summary>
        ''' All stored passwords share this key, and equal passwords give equal cipher text, so a
        ''' stored value can be matched by plain equality.
        ''' </summary>
        Private Const PasswordKey As String = "eBioServer.Passwords"

        Public Shared Function getEncryptedPassword(ByVal Password As String) As String
            Return Encryption64.Encrypt(Password, PasswordKey)
        End Function

        Public Shared Function getDecryptedPassword(ByVal Password As String) As String
            Return Encryption64.Decrypt(Password, PasswordKey)
        End Function
    End Class

    Public Class Encryption64

        Private Shared Function NewAes(ByVal Key As String) As Aes
            ' The key is the SHA-256 of the UTF-8 key text, always 32 bytes, so the cipher is
            ' AES-256 whatever the text's length.
            Dim oAes As Aes = Aes.Create()
            Using sha As SHA256 = SHA256.Create()
                oAes.Key = sha.ComputeHash(Encoding.UTF8.GetBytes(Key))
            End Using
            Return oAes
        End Function

        Private Shared Function Transform(ByVal Data As Byte(), ByVal oTransform As ICryptoTransform) As Byte()
            Using ms As New MemoryStream, cs As New CryptoStream(ms, oTransform, CryptoStreamMode.Write)
                cs.Write(Data, 0, Data.Length)
                ' FlushFinalBlock adds the padding, so output is a multiple of 16 bytes: 5 bytes
                ' in give 16 out, and 16 bytes in give 32.
                cs.FlushFinalBlock()
                Return ms.ToArray()
            End Using
        End Function

        ''' <summary>The same text and key always give the same Base64 text.</summary>
        Public Shared Function Encrypt(ByVal Text As String, ByVal Key As String) As String
            Using oAes = NewAes(Key), md5 As MD5 = MD5.Create()
                ' MD5 gives 16 bytes, one AES block. Deriving the IV from the key makes it fixed
                ' per key, which is why equal texts encrypt equally.
                oAes.IV = md5.ComputeHash(Encoding.UTF8.GetBytes(Key))
                Return Convert.ToBase64String(Transform(Encoding.UTF8.GetBytes(Text), oAes.CreateEncryptor()))
            End Using
        End Function

        ''' <summary>Returns "" for text that was not made by Encrypt with this key.</summary>
        Public Shared Function Decrypt(ByVal Text As String, ByVal Key As String) As String
            Try
                Using oAes = NewAes(Key), md5 As MD5 = MD5.Create()
                    oAes.IV = md5.ComputeHash(Encoding.UTF8.GetBytes(Key))
                    ' Invalid Base64 or a padding check failure throws and becomes ""; any other
                    ' result is returned as decoded UTF-8.
                    Return Encoding.UTF8.GetString(Transform(Convert.FromBase64String(Text), oAes.CreateDecryptor()))
                End Using
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>AES-256-CBC under SHA-256 of the password; Base64 of a random IV followed by the cipher text.</summary>
        Public Shared Function AESEncryptString(ByVal Password As String, ByVal Text As String) As String
            Using oAes = NewAes(Password)
                ' A new random IV on each call means the same text gives different output every
                ' time.
                oAes.GenerateIV()
                Dim cipher As Byte() = Transform(Encoding.UTF8.GetBytes(Text), oAes.CreateEncryptor())
                ' The 16-byte IV comes first, so a decryptor must take those bytes as the IV and
                ' the rest as cipher text.
                Return Convert.ToBase64String(oAes.IV.Concat(cipher).ToArray())
            End Using
        End Function

    End Class

    Public Class CommonFunctions

        ''' <summary>Fills the year, month ("01".."12") and day ("01".."31") selects of a date picker.</summary>
        Public Shared Sub LoadCalender(ByVal drpYear As HtmlSelect, ByVal drpMonth As HtmlSelect, ByVal drpDay As HtmlSelect)
            ' Clearing first lets the picker be reloaded without duplicate items.
            drpYear.Items.Clear()
            drpMonth.Items.Clear()
            drpDay.Items.Clear()
            ' From 2000 through twenty years after the current year, inclusive, so the list grows
            ' by one item each year.
            For intYear As Integer = 2000 To Now.Year + 20
                drpYear.Items.Add(intYear.ToString())
            Next
            For intMonth As Integer = 1 To 12
                drpMonth.Items.Add(intMonth.ToString("00"))
            Next
            ' Always 31 days, whatever month is chosen.
            For intDay As Integer = 1 To 31
                drpDay.Items.Add(intDay.ToString("00"))
            Next
        End Sub

        Public Shared Function LastDayOfMonth(ByVal dtDate As Date) As Date
            ' DaysInMonth accounts for leap years, so a February date gives the 29th in a leap
            ' year and the 28th otherwise.
            Return New Date(dtDate.Year, dtDate.Month, Date.DaysInMonth(dtDate.Year, dtDate.Month))
        End Function

        Public Shared Sub ConvertToHex(ByVal Value As Long, ByRef HexValue As String)
            ' VB's Hex gives uppercase digits with no prefix: 255 gives "FF", and a negative value
            ' gives its 16-digit two's complement, so -1 gives "FFFFFFFFFFFFFFFF".
            HexValue = Hex(Value)
        End Sub

    End Class

End Namespace
