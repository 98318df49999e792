' Connects the add-in to Outlook and adds a send button to each newly composed mail window.
' OnConnection stores the Outlook and add-in objects, finds this assembly's folder and puts it in
' AppPath, logs the version and build time, then loads addin.ini. AppPath must be set first
' because the ini file, the log file and the button image are all read from that folder. Each new
' inspector reloads the settings and, for a fresh mail item, replaces any earlier GPECOLAddin
' toolbar with a new one holding one button. A GPECOLInspectorHandler receives that button and the
' mail item, and InspectorHandlers keeps it so its Click handling stays connected.
Imports Extensibility
Imports System.Runtime.InteropServices

Imports Outlook = Microsoft.Office.Interop.Outlook

''' <summary>
''' COM-visible add-in class; the GUID and ProgId attributes identify it when it is registered and
''' loaded as an Office add-in.
''' </summary>
<GuidAttribute("F51BE245-5DEF-4715-AA0E-3401BAC61204"), ProgIdAttribute("GPECOLAddin.GPECOLConnect")> _
Public Class GPECOLConnect
    Implements Extensibility.IDTExtensibility2

    ''' <summary>
    ''' Declared WithEvents, so assigning it in OnConnection makes inspectors_NewInspector run for
    ''' each window Outlook opens from then on.
    ''' </summary>
    Private WithEvents inspectors As Outlook.Inspectors
    Private WithEvents inspector As Outlook.Inspector
    Private applicationObject As Outlook.Application
    Private addInInstance As Microsoft.Office.Core.COMAddIn

    ' Holds every handler, so that the garbage collector does not take a button's Click connection away.
    Private InspectorHandlers As New ArrayList

    ''' <summary>
    ''' One text used for the button's caption, description and tooltip; the leading and trailing
    ''' spaces are part of what is shown.
    ''' </summary>
    Private Const btnText As String = " Invia PEC "

    ''' <summary>
    ''' Outlook calls these interface members, but the add-in does no work at shutdown, on add-in
    ''' list changes, at startup completion or on disconnection.
    ''' </summary>
    Public Sub OnBeginShutdown(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnBeginShutdown

    End Sub

    Public Sub OnAddInsUpdate(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnAddInsUpdate

    End Sub

    Public Sub OnStartupComplete(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnStartupComplete

    End Sub

    Public Sub OnDisconnection(ByVal RemoveMode As Extensibility.ext_DisconnectMode, ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnDisconnection


    End Sub

    ''' <summary>
    ''' Returns the build time stored in a PE file's header by reading the file's first bytes
    ''' directly.
    ''' </summary>
    Private Function RetrieveLinkerTimestamp(ByVal filePath As String) As DateTime
        Dim b(2047) As Byte
        Dim s As System.IO.Stream = Nothing
        Try
            s = New System.IO.FileStream(filePath, IO.FileMode.Open, IO.FileAccess.Read)
            ' Only the first 2048 bytes are read, so the PE header must start early enough that
            ' offset i + 8 plus four bytes fits in the buffer.
            s.Read(b, 0, 2048)
        Finally
            If Not (s Is Nothing) Then s.Close()
        End Try

        ' In the PE format, offset 0x3C holds the offset of the PE signature, and the 32-bit value
        ' 8 bytes after it is the linker time stamp in seconds since 1970 UTC.
        Dim i As Integer = BitConverter.ToInt32(b, &H3C)
        Dim secondsSince1970 As Integer = BitConverter.ToInt32(b, i + 8)
        Dim dt As New DateTime(1970, 1, 1, 0, 0, 0)
        dt = dt.AddSeconds(secondsSince1970)
        ' Converts to local time by adding only the whole-hour part of the UTC offset; at
        ' UTC+01:00, 10:00 UTC becomes 11:00.
        dt = dt.AddHours(TimeZone.CurrentTimeZone.GetUtcOffset(dt).Hours)
        Return dt
    End Function

    Public Sub OnConnection(ByVal application As Object, ByVal connectMode As Extensibility.ext_ConnectMode, ByVal addInInst As Object, ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnConnection
        Dim asm As System.Reflection.Assembly
        Dim asmVersion As Version
        Dim asmbuildDate As DateTime

        Log("GPECOLConnect", "OnConnection", "----------------------------------------------------------")

        Log("GPECOLConnect", "OnConnection", "Set addInInstance to addInInst object")
        addInInstance = CType(addInInst, Microsoft.Office.Core.COMAddIn)

        Log("GPECOLConnect", "OnConnection", "Set applicationObject to application object")
        applicationObject = CType(application, Outlook.Application)

        Log("GPECOLConnect", "OnConnection", "Set inspectors to application.Inspectors object")
        inspectors = application.Inspectors
        Log("GPECOLConnect", "OnConnection", "Loop through each assembly and find this addin assembly.")
        ' Matches the code base in upper case against GPECOLADDIN.DLL; for
        ' C:\Addin\GPECOLAddin.dll the substring up to the match gives AppPath C:\Addin\, with the
        ' trailing separator. If nothing matches, AppPath stays empty and files resolve against
        ' the current directory.
        For Each asm In System.AppDomain.CurrentDomain.GetAssemblies()
            If asm.CodeBase.ToUpper.IndexOf("GPECOLADDIN.DLL") > -1 Then
                Log("GPECOLConnect", "OnConnection", "This addin assembly has been found get it's startup path and store it in AppPath.")
                AppPath = New Uri(asm.CodeBase).LocalPath
                AppPath = AppPath.Substring(0, AppPath.ToUpper.IndexOf("GPECOLADDIN.DLL"))
                asmVersion = asm.GetName.Version
                asmbuildDate = RetrieveLinkerTimestamp(asm.Location)
                Log("GPECOLConnect", "OnConnection", String.Format("GPEC client per MS Outlook (v. {0}) - {1}", asmVersion.ToString, asmbuildDate.ToString("dd/MM/yyyy HH.mm.ss")))
            End If
        Next

        Log("GPECOLConnect", "OnConnection", "Loading addin.ini content")
        ' Must follow the AppPath assignment because it opens AppPath & addin.ini; the log lines
        ' above stay buffered in memory until loading finishes.
        LoadIniVariables()
    End Sub

    Private Sub inspectors_NewInspector(ByVal Inspector As Microsoft.Office.Interop.Outlook.Inspector) Handles inspectors.NewInspector
        Dim handler As GPECOLInspectorHandler
        Dim toolbar As Microsoft.Office.Core.CommandBar
        Dim button As Microsoft.Office.Core.CommandBarButton
        Dim item As Microsoft.Office.Core.CommandBar
        Dim mail As Outlook.MailItem
        Dim now As Date
        Dim delta As Integer
        Dim pic As stdole.IPictureDisp
        Dim image As System.Drawing.Bitmap
        Dim ver As String
        Dim ver_i As Integer

        Log("GPECOLConnect", "inspectors_NewInspector", "Loading addin.ini content")
        ' Settings are re-read for every window, so edits to addin.ini take effect without
        ' restarting Outlook, and an empty address list gives no button.
        LoadIniVariables()

        If Addresses.Length = 0 Then
            Log("GPECOLConnect", "inspectors_NewInspector", "No PEC addresses found; exiting")
            Exit Sub
        End If

        Log("GPECOLConnect", "inspectors_NewInspector", "A new inspector window was created.  Check if it is Mail inspector.")
        ' Only mail items get the button; appointments, contacts and other item types fall through
        ' without changes.
        If Inspector.CurrentItem.Class = Outlook.OlObjectClass.olMail Then
            Log("GPECOLConnect", "inspectors_NewInspector", "The inspector created is a mail inspector.")

            mail = CType(Inspector.CurrentItem, Outlook.MailItem)

            ver = mail.OutlookVersion
            ver_i = mail.OutlookInternalVersion

            If ver <> "" Or ver_i <> 0 Then
                Log("GPECOLConnect", "inspectors_NewInspector", String.Format("OutLook {0} ({1})", ver, ver_i))
            End If

            now = Microsoft.VisualBasic.Now
            delta = 0
            ' A creation date of 1 Jan 4501 is taken as no date, meaning an unsaved new message,
            ' so delta stays 0.
            If mail.CreationTime.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) = "01/01/4501" Then
                Log("GPECOLConnect", "inspectors_NewInspector", "Creation Date = None - message is new")
            Else
                Log("GPECOLConnect", "inspectors_NewInspector", String.Format("mail.CreationTime = {0}", mail.CreationTime))
                Log("GPECOLConnect", "inspectors_NewInspector", String.Format("_now = {0}", now))
                delta = DateDiff(DateInterval.Second, mail.CreationTime, now)
                Log("GPECOLConnect", "inspectors_NewInspector", String.Format("delta = {0}", delta))
            End If

            ' Items created more than 10 seconds ago, such as a received mail opened for reading,
            ' get no button; one created 30 seconds earlier gives delta 30 and returns.
            If delta > 10 Then
                Log("GPECOLConnect", "inspectors_NewInspector", "mailitem is not _new_...returning")
                Exit Sub
            End If

            Log("GPECOLConnect", "inspectors_NewInspector", "Create a new GPECOLInspectorHandler object to handle the individual inspector.")
            ' Create a new GPECOLInspectorHandler.  This
            ' class handles individual inspector window's toolbar button click.
            handler = New GPECOLInspectorHandler
            Log("GPECOLConnect", "inspectors_NewInspector", "Loop through each command bar and remove any old version of the Send PEC bar.")
            ' Check for the existance of the toolbar.
            For Each item In Inspector.CommandBars
                Log("GPECOLConnect", "inspectors_NewInspector", String.Format("current command bar = {0}", item.Name))
                If item.Name = "GPECOLAddin" Then 'delete old version of the button
                    Log("GPECOLConnect", "inspectors_NewInspector", "deleting current command bar")
                    item.Delete()
                End If
            Next
            Log("GPECOLConnect", "inspectors_NewInspector", "Create the new commandbar named GPECOLAddin.")
            ' The fourth argument marks the bar as temporary, so Office does not keep it after the
            ' session.
            toolbar = Inspector.CommandBars.Add("GPECOLAddin", , , True)
            Log("GPECOLConnect", "inspectors_NewInspector", "Set the commandbar's position to the top.")
            toolbar.Position = Microsoft.Office.Core.MsoBarPosition.msoBarTop

            ' Clicking this button fires the handler.WithEvents.cbbSend_Click event.
            Log("GPECOLConnect", "inspectors_NewInspector", "Create the Send PEC button.")
            button = toolbar.Controls.Add(Microsoft.Office.Core.MsoControlType.msoControlButton)
            Log("GPECOLConnect", "inspectors_NewInspector", "Setting the button description text to 'Send PEC'.")
            button.DescriptionText = btnText
            Log("GPECOLConnect", "inspectors_NewInspector", "Setting the button's visible property to true.")
            button.Visible = True
            Log("GPECOLConnect", "inspectors_NewInspector", "Setting the button caption to 'Send PEC'.")
            button.Caption = btnText
            Log("GPECOLConnect", "inspectors_NewInspector", "Setting the button's style to IconAndCaption.")
            button.Style = Microsoft.Office.Core.MsoButtonStyle.msoButtonIconAndCaption
            Log("GPECOLConnect", "inspectors_NewInspector", "Setting the button tooltip text to 'Send PEC'.")
            button.TooltipText = btnText
            Log("GPECOLConnect", "inspectors_NewInspector", "Add the image to the button.")
            ' The image comes from addin.bmp beside the DLL; a missing file makes the Bitmap
            ' constructor throw before the Try is entered.
            image = New Bitmap(AppPath + "addin.bmp")
            Try
                pic = MyHost.GetIPictureDispFromPicture(image)
                button.Picture = pic
                image.Dispose()
            Catch ex As Exception
                System.Windows.Forms.Clipboard.SetDataObject(image)
                button.PasteFace()
            End Try

            Log("GPECOLConnect", "inspectors_NewInspector", "Setting the command bar's visible property to true.")
            toolbar.Visible = True

            Log("GPECOLConnect", "inspectors_NewInspector", "Pass in the Inspector's MailItem into the GPECOLInspectorHandler.")
            ' Assigning cbbSend, a WithEvents field on the handler, attaches the handler's Click
            ' code to this button.
            handler.mail = CType(Inspector.CurrentItem, Outlook.MailItem)
            Log("GPECOLConnect", "inspectors_NewInspector", "Pass in the button to the GPECOLInspectorHandler.")
            handler.cbbSend = button
            InspectorHandlers.Add(handler)
        End If
    End Sub
End Class

''' <summary>
''' Derives from AxHost only to reach its protected shared GetIPictureDispFromPicture; Shadows
''' republishes it as public, and the constructor just supplies the class id that AxHost requires.
''' </summary>
Public Class MyHost
    Inherits Windows.Forms.AxHost
    Sub New()
        MyBase.New("59EE46BA-677D-4d20-BF10-8D8067CB8B33")
    End Sub

    Public Shared Shadows Function GetIPictureDispFromPicture(ByVal image As System.Drawing.Image) As stdole.IPictureDisp
        Return CType(System.Windows.Forms.AxHost.GetIPictureDispFromPicture(image), stdole.IPictureDisp)
    End Function
End Class
