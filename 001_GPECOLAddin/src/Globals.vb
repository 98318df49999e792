' Holds the add-in's shared settings, loads them from addin.ini and writes the debug log.
' LoadIniVariables resets every setting, reads debug and subjectString from the general section,
' and turns each other section name into an address entry. Log keeps messages in memory while
' loading is incomplete, then appends them to debug.log when debugging is on, or discards them
' when it is off.
Imports AMS.Profile

Module Globals
    Public AppPath As String = ""
    Public IsDebug As Boolean = False
    Public SubjectString As String = ""

    ''' <summary>
    ''' One configured PEC address: the section name and its usePassword value, where 1 asks for a
    ''' password.
    ''' </summary>
    Public Structure address_t
        Public emailAddress As String
        Public usePassword As Integer
    End Structure

    Public Addresses() As address_t = Nothing
    Public usePasswordEnabled As Boolean = False
    ''' <summary>
    ''' False while LoadIniVariables runs; until it becomes True, Log buffers lines instead of
    ''' writing them.
    ''' </summary>
    Private initialized As Boolean = False
    Private CumulativeLog As String = ""

    Public Sub LoadIniVariables()
        Try
            Log("Globals", "LoadIniVariables", "Loading addin.ini")

            ' Set default values
            IsDebug = False
            SubjectString = ""
            ' Starting from an empty array rather than Nothing keeps the callers' Addresses.Length
            ' checks valid even if reading fails below.
            Addresses = {}
            usePasswordEnabled = False
            initialized = False

            ' Open addin.ini
            Dim Iniz As AMS.Profile.Ini = New AMS.Profile.Ini(AppPath & "addin.ini")
            Dim ndx As Integer = 0
            Dim VettoreSezioni() As String
            Dim Che_cosa_sono As String

            ' Set if debugging is On
            If Iniz.GetValue("general", "debug", 0) = 1 Then
                IsDebug = True
            Else
                IsDebug = False
            End If
            Log("Globals", "LoadIniVariables", String.Format("IsDebug = {0}", IsDebug))

            ' Set the string concatenated to the subject when sending the email.
            SubjectString = Iniz.GetValue("general", "subjectString", "")
            Log("Globals", "LoadIniVariables", String.Format("subjectString = {0}", SubjectString))

            VettoreSezioni = Iniz.GetSectionNames()

            If Not VettoreSezioni Is Nothing Then
                Log("Globals", "LoadIniVariables", "Sorting sections")
                ' Sort the sections array.
                Array.Sort(VettoreSezioni)

                ' If General (debug), skip, otherwise we've got a section
                Log("Globals", "LoadIniVariables", "Analyzing sections")

                For Each Che_cosa_sono In VettoreSezioni
                    Log("Globals", "LoadIniVariables", String.Format("Section = {0}", Che_cosa_sono))
                    ' The general section is skipped in any letter case; every other section name
                    ' is stored as an address.
                    If Che_cosa_sono.ToUpper = "GENERAL" Then Continue For
                    ndx = ndx + 1
                    ' The array grows by one per address; sections A, General and B give Addresses
                    ' a length of 2.
                    ReDim Preserve Addresses(ndx - 1)
                    Addresses(ndx - 1).emailAddress = Che_cosa_sono
                    Addresses(ndx - 1).usePassword = CInt(Iniz.GetValue(Che_cosa_sono, "usePassword"))
                    Log("Globals", "LoadIniVariables", String.Format("usePassword = {0}", Addresses(ndx - 1).usePassword))
                    ' A single address with usePassword 1 is enough to make the password form
                    ' appear for every send.
                    If Addresses(ndx - 1).usePassword = 1 Then usePasswordEnabled = True
                Next
            Else
                Log("Globals", "LoadIniVariables", "Cannot find any section")
            End If

            Log("Globals", "LoadIniVariables", String.Format("usePasswordEnabled = {0}", usePasswordEnabled))
            initialized = True
        Catch ex As Exception
            ' On any error, debugging is forced on and loading is marked done, so the buffered
            ' lines and this exception reach debug.log; settings read so far are kept.
            IsDebug = True
            initialized = True
            Log("Globals", "LoadIniVariables", String.Format("Exception {0}{1}{2}", ex.Message, vbCrLf, ex.StackTrace))
        Finally
            ' Runs with initialized True, so this call flushes the buffer to the file or drops it.
            Log("Globals", "LoadIniVariables", "exit sub")
        End Try
    End Sub

    Public Sub Log(ByVal className As String, ByVal method As String, ByVal message As String)
        Dim str As String
        Dim f As System.IO.StreamWriter

        ' Any failure while formatting or writing is caught here and does not reach the caller.
        Try
            str = String.Format("{0:yyyy-MM-dd HH:mm:ss} {1}:{2} - {3}", DateTime.Now, className, method, message)
            If Not initialized Then
                CumulativeLog = CumulativeLog & str & vbCrLf
                Return
            End If

            ' Buffered lines are written ahead of the current one and the file is closed after
            ' each message; with debugging off, the buffer is emptied without output.
            If IsDebug Then
                'Where the log file will be created
                f = New System.IO.StreamWriter(AppPath & "debug.log", True)
                If CumulativeLog <> "" Then
                    f.Write(CumulativeLog)
                    CumulativeLog = ""
                End If
                f.WriteLine(str)
                f.Close()
            Else
                CumulativeLog = ""
            End If
        Catch ex As Exception
            ' Ok errore in log, not to worry.
        End Try
    End Sub

End Module
