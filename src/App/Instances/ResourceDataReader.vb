' Loads one embedded manifest resource into a shared byte array the first time the class is used,
' and provides static readers that decode numbers and length-prefixed byte runs at given offsets
' within it. Callers pass fixed offsets directly, so every value they read depends on the layout
' of the resource contents.
Imports System.IO
Imports System.Resources
Imports System.Reflection
Imports System.Text

Namespace App.Instances
    Friend NotInheritable Class ResourceDataReader
        Friend Shared ReadOnly ResourceBytes As Byte()
        Friend ReadOnly BaseOffset As Integer

        ''' <summary>
        ''' Resolves the resource name by Base64-decoding the literal and reading the bytes as UTF-8
        ''' text, then passes the resulting stream and 97L to StreamByteReader.ReadAll to fill
        ''' ResourceBytes.
        ''' </summary>
        Shared Sub New()
            If ResourceBytes Is Nothing Then
                Dim name As String = "R2FsYXh5VFJBQ0sgSG9zdCU="
                Dim nameBytes As Byte() = Convert.FromBase64String(name)
                name = Encoding.UTF8.GetString(nameBytes, 0, nameBytes.Length)
                Dim stream As Stream = Assembly.GetExecutingAssembly().GetManifestResourceStream(name)
                ResourceBytes = StreamByteReader.ReadAll(97L, stream)
            End If
        End Sub

        Public Sub New()
        End Sub

        ''' <summary>
        ''' BitConverter decodes in the machine's byte order, and an offset with fewer than four
        ''' bytes left before the end throws.
        ''' </summary>
        Friend Shared Function ReadInt32(ByVal offset As Integer) As Integer
            Return BitConverter.ToInt32(ResourceBytes, offset)
        End Function

        Friend Shared Function ReadInt64(ByVal offset As Integer) As Long
            Return BitConverter.ToInt64(ResourceBytes, offset)
        End Function

        Friend Shared Function ReadSingle(ByVal offset As Integer) As Single
            Return BitConverter.ToSingle(ResourceBytes, offset)
        End Function

        Friend Shared Function ReadDouble(ByVal offset As Integer) As Double
            Return BitConverter.ToDouble(ResourceBytes, offset)
        End Function

        ''' <summary>
        ''' The first byte encodes the length. If its top bit is clear, it holds a length of 0 to
        ''' 127. If its top two bits are 10, the length has 14 bits over two bytes, so 0x81 0x02
        ''' gives 1 &lt;&lt; 8 Or 2 = 258. If they are 11, the length has 30 bits over four bytes.
        ''' The payload follows the prefix. BlockCopy counts bytes and writes from target index 0,
        ''' so target must hold at least length bytes.
        ''' </summary>
        Friend Shared Sub ReadLengthPrefixedBytes(ByVal target As Array, ByVal offset As Integer)
            Dim length As Integer = 0
            If (ResourceBytes(offset) And 128) = 0 Then
                length = ResourceBytes(offset)
                offset += 1
            ElseIf (ResourceBytes(offset) And 64) = 0 Then
                length = (CInt(ResourceBytes(offset)) And -129) << 8
                length = length Or CInt(ResourceBytes(offset + 1))
                offset += 2
            Else
                length = (CInt(ResourceBytes(offset)) And -193) << 24
                length = length Or (CInt(ResourceBytes(offset + 1)) << 16)
                length = length Or (CInt(ResourceBytes(offset + 2)) << 8)
                length = length Or CInt(ResourceBytes(offset + 3))
                offset += 4
            End If
            ' A zero-length entry copies nothing and leaves target unchanged.
            If length < 1 Then
                Return
            End If
            Buffer.BlockCopy(ResourceBytes, offset, target, 0, length)
        End Sub
    End Class
End Namespace
