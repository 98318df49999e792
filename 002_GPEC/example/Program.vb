' Calls the GPEC library: saves a configuration file, or loads and checks one.
' Usage: GPECExample.exe save FILE DEBUG SUBJECT ADDRESS:USEPASSWORD...
'        GPECExample.exe load FILE [dtd]

Module Program
    ''' <summary>
    ''' Saving needs at least FILE, DEBUG and SUBJECT after the verb, and loading needs FILE;
    ''' anything shorter falls through to the usage text.
    ''' </summary>
    Sub Main(ByVal args() As String)
        If args.Length >= 4 AndAlso args(0) = "save" Then
            ' Each argument after SUBJECT is split at its last colon, so an argument a:b:1 gives
            ' the address a:b with usePassword 1.
            Dim addresses = args.Skip(4).Select(Function(arg) New XMLUtil.address_t With {
                .emailAddress = arg.Substring(0, arg.LastIndexOf(":")),
                .usePassword = CInt(arg.Substring(arg.LastIndexOf(":") + 1))}).ToArray()
            Dim controlCode As String = ""
            ' The third argument becomes the integer debug flag, and controlCode is filled in by
            ' the save, so it is printed after the call.
            Console.WriteLine("saveXMLConfig returns " & XMLUtil.saveXMLConfig(CInt(args(2)), args(3), addresses, args(1), controlCode))
            Console.WriteLine("controlcode " & controlCode)
        ElseIf args.Length >= 2 AndAlso args(0) = "load" Then
            Dim debug As Integer
            Dim subjectString As String = ""
            Dim addresses() As XMLUtil.address_t = {}
            ' DTD validation runs only when a third argument is exactly dtd, and a good file
            ' returns 0.
            Console.WriteLine("loadXMLConfig returns " & XMLUtil.loadXMLConfig(args(1), debug, subjectString, addresses, args.Length > 2 AndAlso args(2) = "dtd"))
            Console.WriteLine("debug " & debug)
            Console.WriteLine("subjectstring " & subjectString)
            For Each address In addresses
                Console.WriteLine("address " & address.emailAddress & " usePassword " & address.usePassword)
            Next
        Else
            Console.WriteLine("Usage: GPECExample.exe save FILE DEBUG SUBJECT ADDRESS:USEPASSWORD...")
            Console.WriteLine("       GPECExample.exe load FILE [dtd]")
        End If
    End Sub
End Module
