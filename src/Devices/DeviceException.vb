' Exceptions for unusable devices and for data that cannot be decoded; UnknownDataException can
' append a hex dump of the offending bytes to its message.
Namespace Devices
    <Serializable()>
    Friend NotInheritable Class InvalidDeviceException
        Inherits Exception

        ''' <summary>
        ''' Rebuilds a serialized instance; only the serialization formatter calls it.
        ''' </summary>
        Private Sub New(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub
        Friend Sub New()
        End Sub
    End Class

    <Serializable()>
    Friend NotInheritable Class UnknownDataException
        Inherits Exception
        Private Sub New(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub
        Friend Sub New(Message As String)
            MyBase.New(Message)
        End Sub
        ''' <summary>
        ''' Joins message and dump with a colon, so "Bad frame" becomes "Bad frame:" followed by a
        ''' new line and rows such as "00000000   01 02 ...".
        ''' </summary>
        Friend Sub New(Message As String, Data As Byte())
            MyBase.New(Message & ":" & HexView(Data))
        End Sub

        ''' <summary>
        ''' Each row shows an eight-digit hex offset and sixteen byte values with an extra gap after
        ''' the eighth. The same bytes follow as ISO-8859-1 characters, with bytes below &amp;H20
        ''' shown as dots. The short last row is padded with spaces so its text column lines up with
        ''' full rows, and Nothing yields a placeholder line instead.
        ''' </summary>
        Private Shared Function HexView(ByVal Data As Byte()) As String
            If Data Is Nothing Then Return "--- no data ---"

            Dim Ansi As System.Text.Encoding = System.Text.Encoding.GetEncoding("iso-8859-1")
            Dim Ci As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
            Dim Builder As New System.Text.StringBuilder(82 * (Data.Length \ 16 + 1))
            Builder.AppendLine()

            Dim Offset As Integer
            While Offset < Data.Length
                Builder.Append(Offset.ToString("X8", Ci) & "   ")

                Dim Col As Integer = 0
                While Col < 16
                    If Offset + Col < Data.Length Then
                        Builder.Append(Data(Offset + Col).ToString("X2", Ci) & " ")
                        If Col = 7 Then Builder.Append(" ")
                    Else
                        Builder.Append(New String(" "c, (16 - (Data.Length - Offset)) * 3))
                        If Col > 7 Then Exit While
                        Builder.Append(" "c)
                        Exit While
                    End If
                    Col += 1
                End While
                Builder.Append("  ")

                Col = 0
                While Col < 16
                    If Offset + Col < Data.Length Then
                        Dim Ch As Byte = Data(Offset + Col)
                        If Ch < &H20 Then
                            Builder.Append(".")
                        Else
                            Builder.Append(Ansi.GetString(New Byte() {Ch}))
                        End If
                        If Col = 7 Then Builder.Append(" ")
                    Else
                        Builder.Append(New String(" "c, 16 - (Data.Length - Offset)))
                        If Col >= 7 Then Exit While
                        Builder.Append(" "c)
                        Exit While
                    End If
                    Col += 1
                End While

                Builder.AppendLine()
                Offset += 16
            End While
            Return Builder.ToString().Replace(Environment.NewLine & Environment.NewLine, Environment.NewLine)
        End Function
    End Class
End Namespace
