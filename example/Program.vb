'Usage: example.exe DRIVE CODE [TEXT]
Module Program

    Sub Main(ByVal args As String())
        Dim security As New imUSBSecurity()
        Dim validated As Boolean
        Try
            ' An ApplicationException from either call, such as the one for a drive that isn't
            ' USB, skips the rest and prints only its message.
            Console.WriteLine(security.GetUSBSecurityNumber(args(0)))
            ' TEXT, when given, is the third argument to VerifyUSB; the result comes back through
            ' validated.
            If args.Length > 2 Then
                security.VerifyUSB(args(1), validated, args(2))
            Else
                security.VerifyUSB(args(1), validated)
            End If
            Console.WriteLine(validated)
        Catch ex As ApplicationException
            Console.WriteLine(ex.Message)
        End Try
    End Sub

End Module
