' Hooks a Visual Studio add-in into the IDE. On a UI-setup connection it registers a
' RunVistaGadget command and places its button in the localized Tools menu. The IDE then asks
' QueryStatus whether the command is available and calls Exec when the button is clicked. Exec
' saves every modified document first, so the files on disk match the editors, and then hands the
' DTE2 object to RunGadgetHelper, which builds and launches the gadget.
Imports Extensibility
Imports System.Runtime.InteropServices
Imports EnvDTE
Imports EnvDTE80

''' <summary>
''' Add-in entry object. It puts a RunVistaGadget button on the Tools menu and runs the gadget
''' build when that button is clicked.
''' </summary>
'''<seealso class='IDTExtensibility2' />
Public Class Connect : Implements IDTExtensibility2 : Implements IDTCommandTarget
#Region "Fields"

    ''' <summary>
    ''' Set in OnConnection and read later by Exec and SaveAllChangedFiles, so the command only
    ''' works after a connection.
    ''' </summary>
    Private _applicationObject As DTE2
    Private _addInInstance As AddIn

#End Region

#Region "OnConnection"
    Public Sub OnConnection(ByVal application As Object, ByVal connectMode As ext_ConnectMode, ByVal addInInst As Object, ByRef custom As Array) Implements IDTExtensibility2.OnConnection
        _applicationObject = DirectCast(application, DTE2)
        _addInInstance = DirectCast(addInInst, AddIn)
        ' Menu setup happens only in UI-setup mode; other connect modes just keep the two
        ' references.
        If connectMode = ext_ConnectMode.ext_cm_UISetup Then

            Dim commands As Commands2 = _applicationObject.Commands

            Dim toolsMenuName As String

            Try

                ' The Tools caption is looked up in the CommandBar resources by a key made of a
                ' language prefix plus Tools; for LocaleID 1033 the culture is en-US, so the key
                ' is enTools.
                Dim resourceManager As System.Resources.ResourceManager = New System.Resources.ResourceManager("RunVistaGadget.CommandBar", System.Reflection.Assembly.GetExecutingAssembly())
                Dim cultureInfo As System.Globalization.CultureInfo = New System.Globalization.CultureInfo(_applicationObject.LocaleID)

                ' Chinese cultures are keyed by the parent culture name rather than the bare
                ' two-letter code, so the different Chinese variants can map to different
                ' captions.
                If cultureInfo.TwoLetterISOLanguageName = "zh" Then
                    Dim parentCultureInfo As System.Globalization.CultureInfo = cultureInfo.Parent
                    toolsMenuName = resourceManager.GetString(parentCultureInfo.Name + "Tools")
                Else
                    toolsMenuName = resourceManager.GetString(cultureInfo.TwoLetterISOLanguageName + "Tools")
                End If
            Catch e As Exception

                ' Any failure in the culture or resource lookup falls back to the English caption.
                toolsMenuName = "Tools"
            End Try

            Dim commandBars As Microsoft.VisualStudio.CommandBars.CommandBars = CType(_applicationObject.CommandBars, Microsoft.VisualStudio.CommandBars.CommandBars)
            Dim menuBarCommandBar As Microsoft.VisualStudio.CommandBars.CommandBar = commandBars.Item("MenuBar")

            Dim toolsControl As Microsoft.VisualStudio.CommandBars.CommandBarControl = menuBarCommandBar.Controls(toolsMenuName)
            ' The control is converted implicitly to a popup, whose CommandBar is the submenu that
            ' receives the button.
            Dim toolsPopup As Microsoft.VisualStudio.CommandBars.CommandBarPopup = toolsControl

            Try
                ' The command is registered as supported and enabled with picture and text; an
                ' ArgumentException from creating or placing it is swallowed, so the connection
                ' still succeeds and the menu is left as it was.
                Dim runVistaGadgetCommand As Command = commands.AddNamedCommand2(_addInInstance, "RunVistaGadget", "RunVistaGadget", "Executes the command for RunVistaGadget", True, 156, Nothing, vsCommandStatus.vsCommandStatusSupported + vsCommandStatus.vsCommandStatusEnabled, vsCommandStyle.vsCommandStylePictAndText, vsCommandControlType.vsCommandControlTypeButton)
                ' Position 1 puts the button first in the Tools submenu.
                runVistaGadgetCommand.AddControl(toolsPopup.CommandBar, 1)
            Catch argumentException As System.ArgumentException
            End Try
        End If
    End Sub
#End Region

#Region "Other IDTExtensibility2 events"
    Public Sub OnDisconnection(ByVal disconnectMode As Extensibility.ext_DisconnectMode, ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnDisconnection
    End Sub

    Public Sub OnAddInsUpdate(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnAddInsUpdate
    End Sub

    Public Sub OnStartupComplete(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnStartupComplete
    End Sub

    Public Sub OnBeginShutdown(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnBeginShutdown
    End Sub
#End Region

#Region "QueryStatus"
    ''' <summary>
    ''' Answers only when no status text is requested; the full name is the add-in's Connect class
    ''' path plus the command name, and every other command is reported unsupported.
    ''' </summary>
    Public Sub QueryStatus(ByVal commandName As String, ByVal neededText As vsCommandStatusTextWanted, ByRef status As vsCommandStatus, ByRef commandText As Object) Implements IDTCommandTarget.QueryStatus
        If neededText = vsCommandStatusTextWanted.vsCommandStatusTextWantedNone Then
            If commandName = "RunVistaGadget.Connect.RunVistaGadget" Then
                status = _
                 CType(vsCommandStatus.vsCommandStatusEnabled + vsCommandStatus.vsCommandStatusSupported, EnvDTE.vsCommandStatus)
            Else
                status = vsCommandStatus.vsCommandStatusUnsupported
            End If
        End If
    End Sub
#End Region

#Region "Exec"
    Public Sub Exec(ByVal commandName As String, ByVal executeOption As vsCommandExecOption, ByRef varIn As Object, ByRef varOut As Object, ByRef handled As Boolean) Implements IDTCommandTarget.Exec
        ' handled stays False unless this add-in's command runs with the default execute option,
        ' so the IDE can route anything else elsewhere.
        handled = False
        If executeOption = vsCommandExecOption.vsCommandExecOptionDoDefault Then
            If commandName = "RunVistaGadget.Connect.RunVistaGadget" Then
                ' Saving first matters because the packer reads project files from disk, not from
                ' the open editors.
                SaveAllChangedFiles()

                Dim runGadgetHelper As RunGadgetHelper = New RunGadgetHelper(_applicationObject)
                runGadgetHelper.RunGadget()
                handled = True
            End If

        End If
    End Sub

    ''' <summary>
    ''' Saves each document whose Saved flag is False; already-saved documents are left untouched.
    ''' </summary>
    Private Sub SaveAllChangedFiles()
        Dim msg As String = "This windows have been saved: "
        For Each doc As EnvDTE.Document In _applicationObject.Documents
            If doc.Saved = False Then
                doc.Save("")
                msg &= doc.Name & " windows:" & vbNewLine
                For Each win As EnvDTE.Window In doc.Windows
                    msg &= " " & win.Caption & vbNewLine
                Next
            End If
        Next
    End Sub

#End Region

End Class
