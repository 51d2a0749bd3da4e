' Stand-in for the maker's IXVINOR_CrystalTools (the Crystal Reports renderer behind MG2S_CrystalInterface).
' A report file is a text file of this stand-in's own:
'   [Parameters]         one "Name=default value" line per parameter
'   [Body]               the report text; {Name} is replaced by the parameter's value and {@Server},
'                        {@Database}, {@User} by the logon; each non-blank line of the filled body is a row
' Export writes the filled body to the target file, preview shows it in a window, printing appends the copies
' to the spool file of the printer: <temp folder>/spool/<printer name>.prn.
Imports System.Collections.Generic
Imports System.IO
Imports System.Windows.Forms
Imports MG2S_CrystalInterface

Namespace IXVINOR_CrystalTools
  Public Class Tools
    Implements ICrystalDefinition

    Private ReadOnly _AppName As String

    Private Sub New(ByVal pAppName As String)
      _AppName = pAppName
    End Sub

    Public Shared Function getCrystalTools(ByVal pAppName As String) As ICrystalDefinition
      Return New Tools(pAppName)
    End Function

    Public Function loadreport(ByVal pFileName As String) As ICrystalDefinition.ICrystalReport Implements ICrystalDefinition.loadreport
      Return New Report(pFileName, _AppName)
    End Function

    Private Class Report
      Implements ICrystalDefinition.ICrystalReport

      Private ReadOnly _FileName As String
      Private ReadOnly _AppName As String
      Private ReadOnly _Names As New List(Of String)
      Private ReadOnly _Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
      Private ReadOnly _Body As String = ""
      Private _Server As String = ""
      Private _Database As String = ""
      Private _User As String = ""
      Private _Password As String = ""
      Private _Trusted As Boolean
      Private _ModeCnx As ICrystalDefinition.ICrystalReport.en_ModeCnx
      Private _ReplaceConType As ICrystalDefinition.ICrystalReport.en_ReplaceConType

      Public Sub New(ByVal pFileName As String, ByVal pAppName As String)
        _FileName = pFileName
        _AppName = pAppName
        Dim lSection As String = ""
        Dim lBody As New System.Text.StringBuilder
        For Each lLine As String In File.ReadAllLines(pFileName)
          If lSection <> "[BODY]" AndAlso lLine.Trim().StartsWith("[") AndAlso lLine.Trim().EndsWith("]") Then
            lSection = lLine.Trim().ToUpperInvariant()
          ElseIf lSection = "[PARAMETERS]" AndAlso lLine.Contains("=") Then
            Dim lName As String = lLine.Substring(0, lLine.IndexOf("=")).Trim()
            _Names.Add(lName)
            _Values(lName) = lLine.Substring(lLine.IndexOf("=") + 1)
          ElseIf lSection = "[BODY]" Then
            lBody.AppendLine(lLine)
          End If
        Next
        _Body = lBody.ToString()
      End Sub

      Public ReadOnly Property Params As String() Implements ICrystalDefinition.ICrystalReport.Params
        Get
          Return _Names.ToArray()
        End Get
      End Property

      Public Property ParamValue(ByVal pName As String) As Object Implements ICrystalDefinition.ICrystalReport.ParamValue
        Get
          CheckParam(pName)
          Return _Values(pName)
        End Get
        Set(ByVal value As Object)
          CheckParam(pName)
          _Values(pName) = value
        End Set
      End Property

      Private Sub CheckParam(ByVal pName As String)
        If Not _Values.ContainsKey(pName) Then Throw New ArgumentException("Le rapport " & Path.GetFileName(_FileName) & " n'a pas de paramètre " & pName & ".")
      End Sub

      Public Property ReplaceConType As ICrystalDefinition.ICrystalReport.en_ReplaceConType Implements ICrystalDefinition.ICrystalReport.ReplaceConType
        Get
          Return _ReplaceConType
        End Get
        Set(ByVal value As ICrystalDefinition.ICrystalReport.en_ReplaceConType)
          _ReplaceConType = value
        End Set
      End Property

      Public Sub setLogon(ByVal pServer As String, ByVal pDatabase As String, ByVal pUser As String, ByVal pPassword As String, Optional ByVal pModeCnx As ICrystalDefinition.ICrystalReport.en_ModeCnx = ICrystalDefinition.ICrystalReport.en_ModeCnx.cnxOLEDB) Implements ICrystalDefinition.ICrystalReport.setLogon
        _Server = pServer : _Database = pDatabase : _User = pUser : _Password = pPassword : _Trusted = False : _ModeCnx = pModeCnx
      End Sub

      Public Sub setTrustedLogon(ByVal pServer As String, ByVal pDatabase As String, ByVal pTrusted As Boolean) Implements ICrystalDefinition.ICrystalReport.setTrustedLogon
        _Server = pServer : _Database = pDatabase : _User = "" : _Password = "" : _Trusted = pTrusted
      End Sub

      ''' <summary>The body with the parameter values and the logon put in.</summary>
      Private Function Filled() As String
        Dim lText As String = _Body.Replace("{@Server}", _Server).Replace("{@Database}", _Database).Replace("{@User}", If(_Trusted, "(trusted)", _User))
        For Each lName As String In _Names
          lText = lText.Replace("{" & lName & "}", Convert.ToString(_Values(lName)))
        Next
        Return lText
      End Function

      Public Function getRowsCount() As Integer Implements ICrystalDefinition.ICrystalReport.getRowsCount
        Dim lRows As Integer = 0
        For Each lLine As String In Filled().Split({vbCrLf, vbLf}, StringSplitOptions.None)
          If lLine.Trim() <> "" Then lRows += 1
        Next
        Return lRows
      End Function

      Public Sub ExportToFile(ByVal pFileName As String) Implements ICrystalDefinition.ICrystalReport.ExportToFile
        File.WriteAllText(pFileName, Filled())
      End Sub

      ''' <summary>Collated: the whole report pCopies times; else each page (split by a form feed) pCopies times.</summary>
      Public Sub PrintTo(ByVal pPrinterName As String, ByVal pCollate As Boolean, ByVal pCopies As Integer) Implements ICrystalDefinition.ICrystalReport.PrintTo
        Dim lSpool As String = Path.Combine(Path.GetTempPath(), "spool")
        Directory.CreateDirectory(lSpool)
        For Each lChar As Char In Path.GetInvalidFileNameChars()
          pPrinterName = pPrinterName.Replace(lChar, "_"c)
        Next
        Dim lParts() As String = If(pCollate, {Filled()}, Filled().Split(vbFormFeed))
        Dim lOut As New System.Text.StringBuilder
        For Each lPart As String In lParts
          For i As Integer = 1 To If(pCollate, 1, pCopies)
            lOut.Append(lPart).Append(vbFormFeed)
          Next
        Next
        If pCollate Then
          Dim lCopy As String = lOut.ToString()
          lOut.Clear()
          For i As Integer = 1 To pCopies
            lOut.Append(lCopy)
          Next
        End If
        File.AppendAllText(Path.Combine(lSpool, pPrinterName & ".prn"), lOut.ToString())
      End Sub

      Public Sub Preview() Implements ICrystalDefinition.ICrystalReport.Preview
        Using lForm As New Form
          lForm.Text = _AppName & " - " & Path.GetFileName(_FileName)
          lForm.Size = New Drawing.Size(640, 480)
          Dim lView As New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both, .WordWrap = False,
                                          .Dock = DockStyle.Fill, .Font = New Drawing.Font(Drawing.FontFamily.GenericMonospace, 10),
                                          .Text = Filled().Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf)}
          lForm.Controls.Add(lView)
          AddHandler lForm.Shown, Sub() lView.Select(0, 0)
          lForm.ShowDialog()
        End Using
      End Sub

      Public Sub Dispose() Implements IDisposable.Dispose
        _Values.Clear()
      End Sub
    End Class

  End Class
End Namespace
