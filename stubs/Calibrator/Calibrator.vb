''' <summary>
''' Stand-in for the bench calibrator, which is not here: a console program that socat joins to a
''' pseudo terminal linked as COM&lt;n&gt;. It reads commands ended by CR, writes each one to standard
''' error and answers each with one line ended by CR LF. Settings are name=value words: ver, id,
''' pwd, and one per input port (1=0.15, p1=1.013), the value that "in &lt;port&gt;" answers.
''' </summary>
Module Calibrator
    Private settings As New Dictionary(Of String, String)
    ' What each channel was set to, such as "input 200mV", by channel number.
    Private channels As New Dictionary(Of String, String)
    Private outValue As String = ""

    Sub Main(ByVal args() As String)
        Dim input As IO.Stream = Console.OpenStandardInput
        Dim output As IO.Stream = Console.OpenStandardOutput
        Dim command As String = ""
        Dim line As String
        Dim reply() As Byte
        Dim b As Integer

        settings("ver") = "7.010"
        For Each arg As String In args
            settings(arg.Split("=")(0)) = arg.Substring(arg.IndexOf("=") + 1)
        Next

        Do
            b = input.ReadByte
            If b < 0 Then Exit Do

            If b <> 13 Then
                command &= Chr(b)
            Else
                Console.Error.WriteLine(command)
                line = Answer(command)
                If Not IsNothing(line) Then
                    reply = Text.Encoding.ASCII.GetBytes(line & vbCrLf)
                    output.Write(reply, 0, reply.Length)
                    output.Flush()
                End If
                command = ""
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Returns the reply line, or Nothing where a calibrator that refuses gives no answer.
    ''' </summary>
    Function Answer(ByVal command As String) As String
        Dim words() As String = command.Split(" ")
        Dim rest As String = command.Substring(words(0).Length).Trim

        Select Case words(0)
            Case ""
                Return ""
            Case "ver", "id"
                Return Setting(words(0))
            Case "set"
                If words.Length > 3 AndAlso (words(1) = "input" Or words(1) = "output") Then
                    channels(words(2)) = words(1) & " " & String.Join(" ", words, 3, words.Length - 3)
                End If
                Return ""
            Case "out"
                If rest = "?" Then Return outValue
                outValue = rest
                Return ""
            Case "in"
                Return Setting(rest)
            Case "status"
                If channels.ContainsKey(rest) Then Return channels(rest)
                Return "off"
            Case "format"
                If settings.ContainsKey("pwd") AndAlso rest = settings("pwd") Then
                    channels.Clear()
                    outValue = ""
                    Return ""
                End If
        End Select

        Return Nothing
    End Function

    Private Function Setting(ByVal name As String) As String
        If settings.ContainsKey(name) Then Return settings(name)
        Return ""
    End Function
End Module
