Imports System.IO
Imports System.Security.Cryptography
Imports System.Web
Imports System.Xml.Serialization
Imports MySqlConnector

Namespace HelpersObnorelPublic

    Public Class HTTP
        Public Enum ResponseType
            Binary
        End Enum

        ''' <summary>
        ''' Gives the query (with its "?") without the named parameter.
        ''' </summary>
        Public Shared Function RemoveQueryParam(ByVal query As String, ByVal name As String) As String
            ' Example: "?a=1&x=2&b" with name "X" keeps "a=1" and "b" and gives "?a=1&b". Names
            ' are compared without case, empty pieces are dropped, and a Nothing query is treated
            ' as "".
            Dim kept As String() = If(query, "").TrimStart("?"c).Split("&"c).Where(
                Function(p) p <> "" AndAlso Not p.Split("="c)(0).Equals(name, StringComparison.OrdinalIgnoreCase)).ToArray()
            ' When nothing is left, the result is "" and not a lone "?".
            Return If(kept.Length > 0, "?" & String.Join("&", kept), "")
        End Function

        ''' <summary>
        ''' Sends the bytes as the whole response body, as a download named fileName, and ends the
        ''' response.
        ''' </summary>
        Public Shared Sub ResponseBYTE(ByVal bytes As Byte(), ByVal fileName As String, ByVal type As ResponseType, ByVal response As HttpResponse)
            If response Is Nothing Then response = HttpContext.Current.Response
            response.Clear()
            response.ContentType = "application/octet-stream"
            response.AddHeader("Content-Disposition", "attachment; filename=" & fileName)
            ' The Content-Length header is set from the array, so the receiver can read exactly
            ' that many bytes.
            response.AddHeader("Content-Length", bytes.Length.ToString())
            response.BinaryWrite(bytes)
            ' In ASP.NET, Response.End raises ThreadAbortException to stop the page, so code after
            ' this call in the caller does not run.
            response.End()
        End Sub
    End Class

    Public Class SQL2
        ''' <summary>The connection that HelpersAutoprov.Application.SetDbConnectionsII reads from config.ini.</summary>
        Public Shared Property ConnectionString As String

        Public Shared Function Open() As MySqlConnection
            ' Each call opens a new connection that the caller must dispose. ConnectionString is
            ' read at call time, so a reload takes effect on the next Open.
            Dim conn As New MySqlConnection(ConnectionString)
            conn.Open()
            Return conn
        End Function

        Public Shared Function DbIsAccessible() As Boolean
            Try
                ' The connection is opened and closed at once. Any failure, including an empty
                ' connection string, gives False.
                Using conn As MySqlConnection = Open()
                    Return True
                End Using
            Catch ex As Exception
                Return False
            End Try
        End Function
    End Class

    Public Class Data
        ''' <summary>
        ''' XML of the object; with encrypt True, AES-encrypted with a key made from saltKey, the IV
        ''' in front.
        ''' </summary>
        Public Shared Function SerializeObject(ByVal obj As Object, ByVal encrypt As Boolean, ByVal saltKey As String) As Byte()
            Dim ms As New MemoryStream()
            ' The serializer is built from the runtime type, while DeserializeObject uses
            ' GetType(T), so the two agree only when the object's type is T itself.
            Dim xs As New XmlSerializer(obj.GetType())
            xs.Serialize(ms, obj)
            Dim bytes As Byte() = ms.ToArray()
            If encrypt = False Then Return bytes
            ' Aes.Create makes a random IV, so the same object encrypts to different bytes on each
            ' call. The AES defaults of CBC mode and PKCS7 padding apply.
            Using aes As Aes = CreateAes(saltKey)
                Using enc As ICryptoTransform = aes.CreateEncryptor()
                    ' The layout is the 16-byte IV, then the ciphertext. DeserializeObject splits
                    ' it again at the IV's length.
                    Return aes.IV.Concat(enc.TransformFinalBlock(bytes, 0, bytes.Length)).ToArray()
                End Using
            End Using
        End Function

        ''' <summary>
        ''' The object that SerializeObject made, or Nothing when the bytes do not decrypt or parse.
        ''' </summary>
        Public Shared Function DeserializeObject(Of T)(ByVal bytes As Byte(), ByVal decrypt As Boolean, ByVal saltKey As String) As T
            Try
                If decrypt Then
                    Using aes As Aes = CreateAes(saltKey)
                        ' The IV from CreateAes is 16 bytes long, so the first 16 bytes of the
                        ' input are taken as the IV.
                        aes.IV = bytes.Take(aes.IV.Length).ToArray()
                        Using dec As ICryptoTransform = aes.CreateDecryptor()
                            ' A different saltKey gives a different key, which fails at the
                            ' padding or yields bytes that are not XML. The Catch turns either
                            ' case into Nothing.
                            bytes = dec.TransformFinalBlock(bytes, aes.IV.Length, bytes.Length - aes.IV.Length)
                        End Using
                    End Using
                End If
                Return CType(New XmlSerializer(GetType(T)).Deserialize(New MemoryStream(bytes)), T)
            Catch ex As Exception
                ' Nothing gives Nothing for a reference type T and T's default value for a value
                ' type.
                Return Nothing
            End Try
        End Function

        Private Shared Function CreateAes(ByVal saltKey As String) As Aes
            Dim aes As Aes = Aes.Create()
            Using sha As SHA256 = SHA256.Create()
                ' SHA-256 always gives 32 bytes, so the key is AES-256 whatever the length of
                ' saltKey. Both ends must pass the same saltKey.
                aes.Key = sha.ComputeHash(Text.Encoding.UTF8.GetBytes(If(saltKey, "")))
            End Using
            Return aes
        End Function

        Public Shared Function GenericToXML(Of T)(ByVal obj As T, ByVal rootName As String) As String
            Using sw As New StringWriter()
                ' The root element takes rootName in place of the type's name.
                Dim xs As New XmlSerializer(GetType(T), New XmlRootAttribute(rootName))
                xs.Serialize(sw, obj)
                Return sw.ToString()
            End Using
        End Function
    End Class

    Public Class InOut
        Public Shared Function StreamToByteArray(ByVal stream As Stream, ByVal length As Long) As Byte()
            ' length must fit in an Integer. A length of 0 makes an empty array and the loop does
            ' not run.
            Dim bytes(CInt(length) - 1) As Byte
            Dim read As Integer = 0
            ' Stream.Read can return fewer bytes than asked for, so reading repeats until the
            ' array is full or Read returns 0.
            Do While read < bytes.Length
                Dim n As Integer = stream.Read(bytes, read, bytes.Length - read)
                If n = 0 Then Exit Do
                read += n
            Loop
            ' Example: length 10 with the stream ending after 6 bytes gives bytes(5), an array of
            ' 6 bytes.
            If read < bytes.Length Then ReDim Preserve bytes(read - 1)
            Return bytes
        End Function

        Public Shared Sub WriteTextData(ByVal filePath As String, ByVal text As String, ByVal encoding As Text.Encoding)
            ' Encoding.UTF8 writes a byte-order mark at the start of the file.
            File.WriteAllText(filePath, text, If(encoding, System.Text.Encoding.UTF8))
        End Sub
    End Class

End Namespace

Namespace HelpersObnorelPublic.XML
    Public Class Converts
        Public Shared Function IndentXML(ByVal xml As String) As String
            ' XDocument.ToString indents the XML, leaves out the XML declaration and throws on
            ' text that is not well-formed.
            Return XDocument.Parse(xml).ToString()
        End Function
    End Class
End Namespace
