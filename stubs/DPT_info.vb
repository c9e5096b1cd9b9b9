' Stand-in for DPT_info, a library of the program's maker that is not to be had. It lists the
' datapoint types of the KNX standard, main types 1 to 20, from one compact table.
Namespace Global.DPT_info.DPT_info

    Public Class DPT_conversion

        ' "main:subs;" in ascending order; the subs are numbers or ranges "from-to", also ascending.
        Private Const table As String = "1:1-19,21-24,100;2:1-12;3:7-8;4:1-2;5:1,3-6,10;6:1,10,20;" &
            "7:1-7,10-13;8:1-7,10-12;9:1-11,20-28;10:1;11:1;12:1;13:1-2,10-16,100;14:0-79;15:0;" &
            "16:0-1;17:1;18:1;19:1;20:1-8,11-14,17,20-22,100-114,120-122,600-610,801-804"

        ' The second parameter of both functions has no meaning here: the form passes "".
        Public Function getDPTMainNames(ByVal lang As String) As String()
            Return (From entry In table.Split(";"c) Select entry.Split(":"c)(0)).ToArray()
        End Function

        Public Function getDPTSubNames(ByVal main As String, ByVal lang As String) As String()
            Dim subs As New List(Of String)

            For Each entry As String In table.Split(";"c)
                Dim parts() As String = entry.Split(":"c)
                If parts(0) = main Then
                    For Each part As String In parts(1).Split(","c)
                        Dim range() As String = part.Split("-"c)
                        For number As Integer = CInt(range(0)) To CInt(range(range.Length - 1))
                            subs.Add(number.ToString("000"))
                        Next
                    Next
                End If
            Next

            Return subs.ToArray()
        End Function

    End Class

End Namespace
