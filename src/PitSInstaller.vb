' Runs during setup to record the install time and, when an OwnerFile parameter is passed, copy a
' license file into the target folder. Install first saves the current time through Reg; the
' result decides whether a three-month demonstration period is announced. An error while saving
' fails the install, while a failed license copy only shows a warning.
Option Strict Off
Option Explicit On
Imports PitSCls
Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.IO

''' <summary>
''' RunInstaller(True) lets the setup tooling find and run this installer class.
''' </summary>
<RunInstaller(True)> Public Class PitSInstaller
    Inherits System.Configuration.Install.Installer

#Region " Component Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    'Component overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it
    'using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

#End Region

    Public Overrides Sub Install(ByVal stateSaver As System.Collections.IDictionary)
        MyBase.Install(stateSaver)

        ' Paths are joined by plain concatenation below, so both values must already end with a
        ' separator.
        Dim installDir As String = Me.Context.Parameters.Item("TargetDir")
        Dim sourceDir As String = Me.Context.Parameters.Item("SourceDir")

        ' Any non-empty OwnerFile value selects the license path and silences the demonstration
        ' messages.
        Dim isOwnerFile As Boolean = Context.Parameters.Item("OwnerFile") <> ""

        Dim newDate As Date = Now

        Try
            ' A return of zero is taken as an earlier installation, so the expiration stays
            ' unchanged; any other value starts a new period.
            If New Reg(Reg.Name.Install).SaveValue(newDate) = 0 Then
                If Not isOwnerFile Then MsgBox("A previous installation was detected. Expiration date will not be changed", MsgBoxStyle.Information, "PIT-S")
            Else
                If Not isOwnerFile Then
                    ' AddMonths keeps the day where it can, or clamps to the month's last day, so
                    ' the 31st may become the 30th.
                    newDate = newDate.AddMonths(3)
                    MsgBox("Thank you for installing the PIT-S Demonstration version." & vbNewLine & "This program will run with practically full capabilities for three months, that is, until " & newDate.ToShortDateString & "." & vbNewLine & "After the expiration date the program will continue to work with a reduced set of functions." & vbNewLine & "For upgrading to the FULL version please contact Contoso Instruments.", MsgBoxStyle.Information, "PIT-S")
                End If
            End If
        Catch ex As Exception
            ' Throwing InstallException makes the setup fail and roll back.
            Throw New InstallException(ex.Message)
        End Try

        If isOwnerFile Then
            Try
                ' Overwrite is true so that reinstalling replaces an existing license file.
                File.Copy(sourceDir & "PIT-S.Own", installDir & "PIT-S.Own", True)
                MsgBox("FULL version license successfully registered", MsgBoxStyle.Information, "PIT-S")
            Catch ex As Exception
                MsgBox("Could not register as FULL version. Program will run in Demonstration mode. Please contact Contoso Instruments for a License Number" & vbNewLine & _
                "Error reported by system: " & ex.Message, MsgBoxStyle.Exclamation, "PIT-S")
            End Try
        End If
    End Sub
End Class
