' Stand-in for the maker's MG2S_ClassLib.Objets (formerly IXVINOR_ClassLib.Objets): settings kept between runs,
' reversible encryption with a key, text file read and write. Only the members that the project's files call,
' written from those callers (002 VelvoLix, 001, 003, 006).
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml

Namespace MG2S_ClassLib
  Partial Public Module Objets

    ''' <summary>A setting shared by every user of the program: kept in "AppName.settings.xml" next to the program.</summary>
    Public Function GlobalGetSetting(ByVal pAppName As String, ByVal pSection As String, ByVal pKey As String, Optional ByVal pDefault As String = "", Optional ByVal pSettingsFile As String = Nothing) As String
      Return ReadSetting(If(pSettingsFile, GlobalSettingsFile(pAppName)), pSection, pKey, pDefault)
    End Function

    Public Sub GlobalSaveSetting(ByVal pAppName As String, ByVal pSection As String, ByVal pKey As String, ByVal pValue As String, Optional ByVal pSettingsFile As String = Nothing)
      WriteSetting(If(pSettingsFile, GlobalSettingsFile(pAppName)), pSection, pKey, pValue)
    End Sub

    ''' <summary>A setting of the current user: kept in the user's application data folder.</summary>
    Public Function LocalGetSetting(ByVal pAppName As String, ByVal pSection As String, ByVal pKey As String, Optional ByVal pDefault As String = "") As String
      Return ReadSetting(LocalSettingsFile(pAppName), pSection, pKey, pDefault)
    End Function

    Public Sub LocalSaveSetting(ByVal pAppName As String, ByVal pSection As String, ByVal pKey As String, ByVal pValue As String)
      WriteSetting(LocalSettingsFile(pAppName), pSection, pKey, pValue)
    End Sub

    Private Function GlobalSettingsFile(ByVal pAppName As String) As String
      Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, pAppName & ".settings.xml")
    End Function

    Private Function LocalSettingsFile(ByVal pAppName As String) As String
      Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), pAppName, pAppName & ".settings.xml")
    End Function

    ' The file holds <settings><setting section="…" key="…">value</setting>…</settings>.
    Private Function ReadSetting(ByVal pFile As String, ByVal pSection As String, ByVal pKey As String, ByVal pDefault As String) As String
      SyncLock GetType(Objets)
        If Not File.Exists(pFile) Then Return pDefault
        Dim lNode As XmlElement = FindSetting(LoadSettings(pFile), pSection, pKey)
        If lNode Is Nothing Then Return pDefault
        Return lNode.InnerText
      End SyncLock
    End Function

    Private Sub WriteSetting(ByVal pFile As String, ByVal pSection As String, ByVal pKey As String, ByVal pValue As String)
      SyncLock GetType(Objets)
        Dim lDoc As XmlDocument = LoadSettings(pFile)
        Dim lNode As XmlElement = FindSetting(lDoc, pSection, pKey)
        If lNode Is Nothing Then
          lNode = lDoc.CreateElement("setting")
          lNode.SetAttribute("section", pSection)
          lNode.SetAttribute("key", pKey)
          lDoc.DocumentElement.AppendChild(lNode)
        End If
        lNode.InnerText = If(pValue, "")
        Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(pFile)))
        lDoc.Save(pFile)
      End SyncLock
    End Sub

    Private Function LoadSettings(ByVal pFile As String) As XmlDocument
      Dim lDoc As New XmlDocument
      If File.Exists(pFile) Then
        lDoc.Load(pFile)
      Else
        lDoc.AppendChild(lDoc.CreateElement("settings"))
      End If
      Return lDoc
    End Function

    Private Function FindSetting(ByVal pDoc As XmlDocument, ByVal pSection As String, ByVal pKey As String) As XmlElement
      For Each lNode As XmlElement In pDoc.DocumentElement.GetElementsByTagName("setting")
        If String.Equals(lNode.GetAttribute("section"), pSection, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(lNode.GetAttribute("key"), pKey, StringComparison.OrdinalIgnoreCase) Then Return lNode
      Next
      Return Nothing
    End Function

    ''' <summary>Encrypts a text with a key (AES, key from SHA-256 of the key text, random IV): Base64 of IV and cipher text.</summary>
    Public Function StrCrypt(ByVal pText As String, ByVal pKey As String) As String
      If String.IsNullOrEmpty(pText) Then Return ""
      Using lAes As Aes = Aes.Create()
        lAes.Key = CryptKey(pKey)
        lAes.GenerateIV()
        Using lEnc As ICryptoTransform = lAes.CreateEncryptor()
          Dim lData() As Byte = Encoding.UTF8.GetBytes(pText)
          Dim lCipher() As Byte = lEnc.TransformFinalBlock(lData, 0, lData.Length)
          Dim lOut(lAes.IV.Length + lCipher.Length - 1) As Byte
          lAes.IV.CopyTo(lOut, 0)
          lCipher.CopyTo(lOut, lAes.IV.Length)
          Return Convert.ToBase64String(lOut)
        End Using
      End Using
    End Function

    ''' <summary>Decrypts a text of StrCrypt with the same key. A text that does not decrypt with that key raises an
    ''' error, or gives "" when pRaiseError is False.</summary>
    Public Function StrDecrypt(ByVal pText As String, ByVal pKey As String, Optional ByVal pRaiseError As Boolean = True) As String
      If String.IsNullOrEmpty(pText) Then Return ""
      Try
        Dim lData() As Byte = Convert.FromBase64String(pText)
        Using lAes As Aes = Aes.Create()
          lAes.Key = CryptKey(pKey)
          Dim lIV(lAes.BlockSize \ 8 - 1) As Byte
          Array.Copy(lData, lIV, lIV.Length)
          lAes.IV = lIV
          Using lDec As ICryptoTransform = lAes.CreateDecryptor()
            Return Encoding.UTF8.GetString(lDec.TransformFinalBlock(lData, lIV.Length, lData.Length - lIV.Length))
          End Using
        End Using
      Catch ex As Exception When Not pRaiseError AndAlso (TypeOf ex Is FormatException OrElse TypeOf ex Is CryptographicException OrElse TypeOf ex Is ArgumentException)
        Return ""
      End Try
    End Function

    Private Function CryptKey(ByVal pKey As String) As Byte()
      Using lSha As SHA256 = SHA256.Create()
        Return lSha.ComputeHash(Encoding.UTF8.GetBytes(If(pKey, "")))
      End Using
    End Function

    ''' <summary>Reads a whole text file. pEncoding Nothing: UTF-8; with pDetectEncoding a byte order mark chooses it.
    ''' On error: a message box when pShowError, the error raised when pRaiseError, else "".</summary>
    Public Function FileRead(ByVal pFileName As String, Optional ByVal pShowError As Boolean = False, Optional ByVal pRaiseError As Boolean = True, Optional ByVal pEncoding As Encoding = Nothing, Optional ByVal pDetectEncoding As Boolean = True) As String
      Try
        Using lReader As New StreamReader(pFileName, If(pEncoding, Encoding.UTF8), pDetectEncoding)
          Return lReader.ReadToEnd()
        End Using
      Catch ex As IOException When pShowError OrElse Not pRaiseError
        If pShowError Then MsgBox(ex.Message, MsgBoxStyle.Critical)
        If pRaiseError Then Throw
        Return ""
      End Try
    End Function

    ''' <summary>Writes a text file (appended when pAppend). pEncoding Nothing: UTF-8. On error: a message box and
    ''' False when pShowError, else the error is raised.</summary>
    Public Function FileWrite(ByVal pFileName As String, ByVal pText As String, Optional ByVal pAppend As Boolean = False, Optional ByVal pShowError As Boolean = False, Optional ByVal pEncoding As Encoding = Nothing) As Boolean
      Try
        Using lWriter As New StreamWriter(pFileName, pAppend, If(pEncoding, New UTF8Encoding(False)))
          lWriter.Write(pText)
        End Using
        Return True
      Catch ex As IOException When pShowError
        MsgBox(ex.Message, MsgBoxStyle.Critical)
        Return False
      End Try
    End Function

  End Module
End Namespace
