Imports System.Text
Imports System.Security.Cryptography
Imports System.IO
Imports System.Reflection
Imports System.Xml

''' <summary>
''' Shared helper class that saves and loads a mail configuration as XML, guards it with a control
''' code, and keeps the validation flags and log path in shared fields, so calls on different
''' threads share that state.
''' </summary>
Public Class XMLUtil

    Public Structure address_t
        Implements IComparable(Of address_t)

        Public emailAddress As String
        Public usePassword As Integer

        ''' <summary>
        ''' Orders addresses only by email text, so saveXMLConfig's sort ignores usePassword and
        ''' leaves entries with equal emails in no guaranteed order; an entry whose emailAddress is
        ''' Nothing throws here.
        ''' </summary>
        Public Function CompareTo(ByVal other As address_t) As Integer Implements IComparable(Of address_t).CompareTo
            Return emailAddress.CompareTo(other.emailAddress)
        End Function
    End Structure

    Public Shared Sub setLogPath(ByVal path As String)
        logPath = path
    End Sub

    ''' <summary>
    ''' Appends "timestamp class:method - message" to the file set by setLogPath; does nothing while
    ''' that path is empty and swallows any write failure, so logging never changes a caller's
    ''' result.
    ''' </summary>
    Private Shared Sub log(ByVal className As String, ByVal method As String, ByVal message As String)
        If logPath = "" Then
            Return
        End If
        Try

            Dim logLine As String = String.Format("{0:yyyy-MM-dd HH:mm:ss} {1}:{2} - {3}", DateTime.Now, className, method, message)
            Dim elog As StreamWriter = New StreamWriter(logPath, True)
            elog.WriteLine(logLine)
            elog.Close()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Reading the file through the validating reader drives DTD checking;
    ''' XMLValidationEventHandler clears isValid on any error, and a malformed document throws out
    ''' of Read instead of returning False.
    ''' </summary>
    Private Shared Function IsXmlValid(ByVal xmlpath As String) As Boolean
        Dim r As New XmlTextReader(xmlpath)
        ' The DTD that the DOCTYPE names is read only through a resolver that is set.
        r.XmlResolver = New XmlUrlResolver()
        Dim validator As New XmlValidatingReader(r)

        ' The shared flags are reset before each run, so a failure from an earlier file cannot
        ' leak into this result.
        errorvalidating = ""
        isValid = True

        validator.ValidationType = ValidationType.DTD

        AddHandler validator.ValidationEventHandler, AddressOf XMLValidationEventHandler

        Try
            While validator.Read()
            End While
        Finally
            validator.Close()
        End Try

        Return isValid
    End Function

    ''' <summary>
    ''' Upper-cases the text, takes its UTF-16 little-endian bytes, hashes them with MD5, then turns
    ''' the Base64 form into hex; the 16-byte hash gives 24 Base64 characters and so 48 hex digits,
    ''' and because the Base64 ends in "==" (code 61, hex 3D) the hash always ends in "3D3D".
    ''' </summary>
    Private Shared Function GenerateHash(ByVal SourceText As String) As String
        Dim ByteSourceText() As Byte = New Byte() {}
        Dim ByteHash() As Byte = New Byte() {}
        Dim Ue As New System.Text.UnicodeEncoding()
        ByteSourceText = Ue.GetBytes(SourceText.ToUpper())
        Dim Md5 As New System.Security.Cryptography.MD5CryptoServiceProvider()
        ByteHash = Md5.ComputeHash(ByteSourceText)
        Return Data_Asc_Hex(Convert.ToBase64String(ByteHash))
    End Function

    ''' <summary>
    ''' Replaces each character with the hex of its character code, for example "A" (65) becomes
    ''' "41"; Base64 characters all give exactly two digits.
    ''' </summary>
    Private Shared Function Data_Asc_Hex(ByVal Data As String) As String

        Dim RetHex As String = ""

        While Data.Length > 0
            Dim AscStr As String = Hex(Asc(Data.Substring(0, 1).ToString()))

            Data = Data.Substring(1, Data.Length - 1)

            RetHex = RetHex & AscStr
        End While

        Return RetHex

    End Function

    ''' <summary>
    ''' Reverses Data_Asc_Hex two hex digits at a time, for example "41" becomes "A"; an odd-length
    ''' input throws on the last Substring.
    ''' </summary>
    Private Shared Function Data_Hex_Asc(ByVal Data As String) As String

        Dim RetAsc As String = ""
        Dim HexStr As String = ""
        While Data.Length > 0

            RetAsc = Convert.ToChar(Convert.ToUInt32(Data.Substring(0, 2), 16)).ToString()

            Data = Data.Substring(2, Data.Length - 2)

            HexStr = HexStr & RetAsc

        End While

        Return HexStr

    End Function

    Public Shared Function loadXMLConfig(ByVal path As String, ByRef debug As Integer, ByRef subjectString As String, ByRef addresses() As address_t, ByVal validate_DTD As Boolean) As Integer
        'loadXMLConfig


        '--returns--
        '0 = OK
        '1 = Exception
        '2 = XML cannot be validated with DTD
        '3 = Error calculating control code
        '4 = Control code mismatch
        '5 = XML not valid - bad structure

        Dim newAddresses() As address_t
        Dim myDataSet As New DataSet()
        Dim controlCode As String = ""
        Dim calculatedControlCode As Object = ""
        Dim xmlError As Integer = 0
        Dim canValidate As Boolean = False

        Try

            If validate_DTD Then
                canValidate = IsXmlValid(path)
                If Not canValidate Then
                    log("XMLUtil", "loadXMLConfig", "xml cannot be validated")
                    Return 2
                End If

            End If

            ' The file is always parsed from config.gpec beside the running assembly, so any other
            ' source path is first copied there.
            Dim assemblyPath = System.Reflection.Assembly.GetExecutingAssembly().Location
            Dim destFile As String = String.Format("{0}\config.gpec", System.IO.Path.GetDirectoryName(assemblyPath))


            ' Case-insensitive comparison avoids copying the file onto itself when the caller
            ' already passes the local copy.
            If path.ToUpper <> destFile.ToUpper Then

                If File.Exists(destFile) Then
                    ' Clearing attributes first lets a read-only old copy be deleted.
                    File.SetAttributes(destFile, FileAttributes.Normal)
                    File.Delete(destFile)
                End If


                File.Copy(path, destFile, True)

                path = destFile
            End If


            xmlError = XML2DataSet(myDataSet, path)

            'XML not valid - bad structure
            If xmlError <> 0 Then
                log("XMLUtil", "loadXMLConfig", String.Format("XML2DataSet() returns {0} - path = {1}", xmlError, path))
                Return 5
            End If

            'copio gli indirizzi in un array
            Dim i As Integer = 0
            ' A configuration without addresses has no address table; an empty one stands in.
            If myDataSet.Tables("address") Is Nothing Then myDataSet.Tables.Add("address")
            ' Zero rows gives ReDim(-1), an empty array, so calcControlCode sees no addresses.
            ReDim newAddresses(myDataSet.Tables("address").Rows.Count() - 1)
            For Each row As DataRow In myDataSet.Tables("address").Rows

                newAddresses(i).emailAddress = row("email").ToString()
                ' A non-numeric usepassword value throws and is reported as code 1.
                newAddresses(i).usePassword = Convert.ToInt32(row("usepassword").ToString)

                i += 1
            Next
            ' The ByRef outputs are assigned before the control code is checked, so on return
            ' codes 3 and 4 the caller already holds the loaded values.
            addresses = newAddresses

            'setto le variabili globali esterne
            debug = CInt(myDataSet.Tables("config").Rows(0)("debug"))
            ' ReadXml turns each nested element into its own table, so controlcode sits in the
            ' gpec table while debug and subjectstring sit in config; a missing table or row
            ' throws and yields code 1.
            controlCode = myDataSet.Tables("gpec").Rows(0)("controlcode")
            subjectString = myDataSet.Tables("config").Rows(0)("subjectstring")

            ' Addresses are hashed in file order, which matches saveXMLConfig only because it
            ' wrote them already sorted.
            xmlError = calcControlCode(debug, subjectString, newAddresses, calculatedControlCode)

            If xmlError <> 0 Then
                log("XMLUtil", "loadXMLConfig", String.Format("calcControlCode() returns {0}", xmlError))
                Return 3
            End If


            ' The stored code must equal the recomputed one as text; any edit to debug, subject,
            ' an email or a usepassword flag changes the hash and gives code 4.
            If calculatedControlCode <> controlCode Then
                log("XMLUtil", "loadXMLConfig", String.Format("calculatedControlCode ({0}) differs from controlCode ({1})", calculatedControlCode, controlCode))
                Return 4
            End If


        Catch ex As Exception
            log("XMLUtil", "loadXMLConfig", String.Format("{0}{1}{2}", ex.Message, vbCrLf, ex.StackTrace))
            Return 1
        End Try

        Return 0

    End Function


    ''' <summary>
    ''' Returns 0 on success, 999 when the control code cannot be computed, 2 when writing the file
    ''' fails, and 1 for other errors such as a failed sort.
    ''' </summary>
    Public Shared Function saveXMLConfig(ByVal debug As Integer, ByVal subjectString As String, ByVal addresses() As address_t, ByVal path As String, ByRef controlCode As String) As Integer
        ' The "u" pattern ends in "Z", which is removed to leave "yyyy-MM-dd HH:mm:ss".
        Dim mydatatoday As String = DateTime.Now.ToString("u").Replace("Z", "")

        Dim retcode As Integer = 0

        Try
            ' Sorts the caller's own array in place, so the caller sees the new order afterwards.
            System.Array.Sort(Of address_t)(addresses)

            controlCode = ""
            retcode = calcControlCode(debug, subjectString, addresses, controlCode)

            If retcode <> 0 Then
                log("XMLUtil", "saveXMLConfig", String.Format("calcControlCode() returns {0}", retcode))
                'Errore calcolo controlcode
                Return retcode
            End If

            Try
                Dim eXML_file As StreamWriter = File.CreateText(path)
                eXML_file.WriteLine("<?xml version=""1.0"" encoding=""UTF-8""?>")
                ' IsXmlValid later resolves this DOCTYPE to check the file against its DTD.
                eXML_file.WriteLine("<!DOCTYPE gpec SYSTEM """ & DTD_ADDRESS & """>")
                eXML_file.WriteLine("<gpec>")
                eXML_file.WriteLine("  <controlcode>" & controlCode & "</controlcode>")
                eXML_file.WriteLine("  <date>" & mydatatoday & "</date>")
                eXML_file.WriteLine("  <config>")
                eXML_file.WriteLine("    <debug>" & debug & "</debug>")
                ' Text values are escaped so markup characters survive as data; debug and
                ' usePassword are integers and need none.
                eXML_file.WriteLine("    <subjectstring>" & System.Security.SecurityElement.Escape(subjectString) & "</subjectstring>")

                eXML_file.WriteLine("    <addresses>")

                Dim i As Integer
                For i = 0 To addresses.Length - 1
                    eXML_file.WriteLine("      <address>")

                    eXML_file.WriteLine("        <email>" & System.Security.SecurityElement.Escape(addresses(i).emailAddress) & "</email>")
                    eXML_file.WriteLine("        <usepassword>" & addresses(i).usePassword & "</usepassword>")

                    eXML_file.WriteLine("      </address>")
                Next

                eXML_file.WriteLine("    </addresses>")

                eXML_file.WriteLine("  </config>")
                eXML_file.WriteLine("</gpec>")
                eXML_file.Close()
            Catch ex As Exception
                log("XMLUtil", "saveXMLConfig", String.Format("{0}{1}{2}", ex.Message, vbCrLf, ex.StackTrace))
                'Errore scrittura file
                Return 2
            End Try


        Catch ex As Exception
            log("XMLUtil", "saveXMLConfig", String.Format("{0}{1}{2}", ex.Message, vbCrLf, ex.StackTrace))
            'Errore in calcolo control code
            Return 1
        End Try

        'va tutto bene
        Return 0
    End Function

    ''' <summary>
    ''' Builds one string of the hashed constant, debug, subject and then each email followed by its
    ''' usePassword, and hashes it; for example debug 1, subject "X" and one address "a@b" with 0
    ''' give hash(constant) &amp; "1Xa@b0".
    ''' </summary>
    Private Shared Function calcControlCode(ByVal debug As Integer, ByVal subjectString As String, ByVal addresses() As address_t, ByRef controlCode As String) As Integer
        Dim mystr As String = ""

        Try
            'compongo la stringa unica di tutti questi valori
            'md5string
            mystr += GenerateHash(MD5STRING)
            'debug
            mystr &= debug
            'subjectString
            mystr += subjectString

            'gli indirizzi
            Dim i As Integer
            For i = 0 To addresses.Length - 1
                'emailAddress
                mystr += addresses(i).emailAddress
                'usePassword
                mystr &= addresses(i).usePassword
            Next

            'now calculate
            controlCode = GenerateHash(mystr)

        Catch ex As Exception
            log("XMLUtil", "calcControlCode", String.Format("{0}{1}{2}", ex.Message, vbCrLf, ex.StackTrace))
            Return 999
        End Try

        Return 0

    End Function

    ''' <summary>
    ''' Only the last message is kept in errorvalidating, but any single event is enough to clear
    ''' isValid.
    ''' </summary>
    Private Shared Sub XMLValidationEventHandler(ByVal sender As Object, ByVal args As System.Xml.Schema.ValidationEventArgs)
        isValid = False
        errorvalidating = args.Message
    End Sub

    ''' <summary>
    ''' The stream is closed only if it was opened, so a missing file is reported as 1 without a
    ''' second error in Finally.
    ''' </summary>
    Public Shared Function XML2DataSet(ByRef dSet As DataSet, ByVal xmlpath As String) As Integer
        Dim fs As FileStream = Nothing
        Dim fsOpened As Boolean = False
        Try
            fs = New FileStream(xmlpath, FileMode.Open, FileAccess.Read)
            fsOpened = True
            dSet.ReadXml(fs)
        Catch ex As Exception
            log("XMLUtil", "XML2DataSet", String.Format("{0}{1}{2}", ex.Message, vbCrLf, ex.StackTrace))
            Return 1
        Finally
            If (fsOpened) Then
                fs.Close()
            End If
        End Try

        Return 0

    End Function

    ''' <summary>
    ''' Written by IsXmlValid and XMLValidationEventHandler during one validation pass.
    ''' </summary>
    Private Shared isValid As Boolean = True

    Private Shared errorvalidating As String = ""

    ''' <summary>
    ''' Empty means logging is off until setLogPath is called.
    ''' </summary>
    Private Shared logPath As String = ""

    Private Const DTD_ADDRESS As String = "http://www.configvendor.example/download/gpec/config_gpec.dtd"
    ''' <summary>
    ''' Its hash is the first part of every control code, so changing it invalidates every saved
    ''' configuration.
    ''' </summary>
    Private Const MD5STRING As String = "LA MAMMA VA AL MERCATO"

End Class
