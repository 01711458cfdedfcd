Imports System.Text.RegularExpressions

Namespace RenleTro.Windows.Forms
''' <summary>
''' Checks registered text boxes as they change, marks an invalid one and tells ControlValidated.
''' </summary>
Public Class FormValidator
    Public Event ControlValidated(ByVal Control As System.Windows.Forms.Control, ByVal IsValid As Boolean)

    Private Const IPAddressPattern As String = "^((25[0-5]|2[0-4][0-9]|1[0-9][0-9]|[1-9]?[0-9])\.){3}(25[0-5]|2[0-4][0-9]|1[0-9][0-9]|[1-9]?[0-9])$"
    Private ReadOnly mRules As New Dictionary(Of System.Windows.Forms.Control, Func(Of String, Boolean))
    Private ReadOnly mErrors As New System.Windows.Forms.ErrorProvider

    ''' <summary>
    ''' The control's text must match Pattern; an empty text is valid unless Required.
    ''' </summary>
    Public Sub AddCustomRegEx(ByVal Control As System.Windows.Forms.Control, ByVal InitialValue As String, ByVal Pattern As String, ByVal Required As Boolean)
        Add(Control, InitialValue, Function(text) If(text = "", Not Required, Regex.IsMatch(text, Pattern)))
    End Sub

    ''' <summary>
    ''' The control's text must be empty or an IPv4 address.
    ''' </summary>
    Public Sub AddIPAddress(ByVal Control As System.Windows.Forms.Control, ByVal InitialValue As String)
        Add(Control, InitialValue, Function(text) text = "" OrElse Regex.IsMatch(text, IPAddressPattern))
    End Sub

    Public Function AllControlsAreValid() As Boolean
        Return mRules.Keys.All(Function(c) IsValid(c))
    End Function

    Private Sub Add(ByVal Control As System.Windows.Forms.Control, ByVal InitialValue As String, ByVal Rule As Func(Of String, Boolean))
        mRules(Control) = Rule
        Control.Text = If(InitialValue, "")
        AddHandler Control.TextChanged, AddressOf Control_TextChanged
    End Sub

    Private Function IsValid(ByVal Control As System.Windows.Forms.Control) As Boolean
        Return mRules(Control)(Control.Text.Trim())
    End Function

    Private Sub Control_TextChanged(ByVal sender As Object, ByVal e As EventArgs)
        Dim control As System.Windows.Forms.Control = CType(sender, System.Windows.Forms.Control)
        Dim valid As Boolean = IsValid(control)
        mErrors.SetError(control, If(valid, "", "Invalid value"))
        RaiseEvent ControlValidated(control, valid)
    End Sub
End Class

Public Module ControlUtils
    ''' <summary>
    ''' The control of that name anywhere below Parent, or Nothing.
    ''' </summary>
    Public Function FindDescendant(ByVal Parent As System.Windows.Forms.Control, ByVal Name As String) As System.Windows.Forms.Control
        Return Parent.Controls.Find(Name, True).FirstOrDefault()
    End Function
End Module

Public Class AboutBox
    ''' <summary>
    ''' Shows the program's title, version, company and copyright.
    ''' </summary>
    Public Shared Sub Show()
        Dim info = My.Application.Info
        System.Windows.Forms.MessageBox.Show(String.Format("{0}{4}Version {1}{4}{2}{4}{3}", info.Title, info.Version, info.CompanyName, info.Copyright, Environment.NewLine),
                                             "About " & info.Title, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information)
    End Sub
End Class
End Namespace
