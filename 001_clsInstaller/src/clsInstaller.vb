Imports System.ComponentModel
Imports System.Configuration.Install
Imports Microsoft.Win32


<RunInstaller(True)> Public Class clsInstaller
    Inherits System.Configuration.Install.Installer

    'Overrides the Dispose method to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> Protected Overrides Sub Dispose(ByVal disposing As Boolean)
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

    Dim infoCulture As New System.Globalization.CultureInfo("en-US", True)
    Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    Public Overrides Sub Install(ByVal savedState As System.Collections.IDictionary)
        'The trial period for the program is written into the
        'registry here. This is because the program
        'has to run as admin from the packaging part but if the
        'user is given limited previlidges then the program will
        'have lower previlidges and will not be able to access
        'the local machine part of the registry when run from the
        'client's computer
        Dim enc_RegVal As String
        Try

            MyBase.Install(savedState)
            'the values are empty if the program has not run - 
            'if it has then do not change the values
            If ReadProgRegistry("sysref") = "" And ReadMSRegistry("sysref") = "" Then
                Try
                    enc_RegVal = DateTime.Now.ToString(infoCulture) & "," & DateTime.Now.ToString(infoCulture) & "," & 0
                    enc_RegVal = encryptTrial(enc_RegVal)
                    WriteToRegistry("sysref", enc_RegVal)
                Catch e As Exception

                End Try

            End If
        Catch e As Exception
            MsgBox("Failed to install program")
        End Try
    End Sub

    Private Sub WriteToRegistry(ByVal strBranch As String, ByVal strValue As String)
        Dim objregkey As RegistryKey
        Dim obj_keych As RegistryKey

        objregkey = Registry.LocalMachine
        obj_keych = objregkey.CreateSubKey("SOFTWARE").CreateSubKey("Microsoft").CreateSubKey("MSDDP")
        obj_keych.SetValue(strBranch, strValue)
        obj_keych.Close()
        'also write to subkey SMSWiZ
        obj_keych = objregkey.CreateSubKey("SOFTWARE").CreateSubKey("SMSWiZ")
        obj_keych.SetValue(strBranch, strValue)
        obj_keych.Close()
    End Sub

    Private Function ReadProgRegistry(ByVal strBranch As String) As String
        Dim objregkey As RegistryKey
        Dim obj_keych As RegistryKey
        Try
            objregkey = Registry.LocalMachine
            obj_keych = objregkey.CreateSubKey("SOFTWARE").CreateSubKey("SMSWiZ")
        Catch x As Exception
        End Try
        Return obj_keych.GetValue(strBranch)
    End Function

    Private Function ReadMSRegistry(ByVal strBranch As String) As String
        Dim objregkey As RegistryKey
        Dim obj_keych As RegistryKey
        Try
            objregkey = Registry.LocalMachine
            obj_keych = objregkey.CreateSubKey("SOFTWARE").CreateSubKey("Microsoft").CreateSubKey("MSDDP")
        Catch x As Exception
        End Try
        Return obj_keych.GetValue(strBranch)
    End Function

    Private Function encryptTrial(ByVal strVal As String) As String
        'A basic encryption routine to be used for storing trial details in the registry.
        Dim UTF8 As System.Text.UTF8Encoding = New System.Text.UTF8Encoding()
        Dim encodedBytes() As Byte
        Dim encodedstring, tmp1 As String
        Dim tmp As Char
        Dim tmpAsc As Integer
        Try
            tmp1 = ""
            For Each tmp In strVal
                tmpAsc = Asc(tmp) + 10
                tmp1 += Chr(tmpAsc)
            Next
            encodedBytes = UTF8.GetBytes(tmp1)
            encodedstring = System.Convert.ToBase64String(encodedBytes)
        Catch e As Exception

        End Try
        Return encodedstring
    End Function

End Class
