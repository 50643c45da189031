Imports System.IO
Imports System.Security.Cryptography
Imports System.Xml

Namespace CryptoXML
    ''' <summary>
    ''' Replacement for the XML decryption library that reads the .settings and .newtext files. A
    ''' file is the AES-256-CBC (PKCS7) encryption of the UTF-8 XML that DataSet.WriteXml writes;
    ''' key and IV are the first 32 and next 16 bytes of Rfc2898DeriveBytes(password, UTF-8 bytes
    ''' of keyName, 1000 iterations).
    ''' </summary>
    Public Class XMLEncryptor
        Private ReadOnly m_strKeyName As String
        Private ReadOnly m_strPassword As String

        Public Sub New(ByVal keyName As String, ByVal password As String)
            m_strKeyName = keyName
            m_strPassword = password
        End Sub

        ''' <summary>
        ''' Returns the DataSet the file holds, or Nothing when the file can't be read, decrypted
        ''' or parsed. Values may hold any character, so the XML is read without character checks.
        ''' </summary>
        Public Function ReadEncryptedXML(ByVal strPath As String) As DataSet
            Try
                Using objKey As New Rfc2898DeriveBytes(m_strPassword, System.Text.Encoding.UTF8.GetBytes(m_strKeyName), 1000),
                      objAes As Aes = Aes.Create()
                    objAes.Key = objKey.GetBytes(32)
                    objAes.IV = objKey.GetBytes(16)
                    Using objFile As New FileStream(strPath, FileMode.Open, FileAccess.Read),
                          objDecrypted As New CryptoStream(objFile, objAes.CreateDecryptor(), CryptoStreamMode.Read),
                          objReader As XmlReader = XmlReader.Create(New StreamReader(objDecrypted, System.Text.Encoding.UTF8), New XmlReaderSettings With {.CheckCharacters = False})
                        Dim dsData As New DataSet
                        dsData.ReadXml(objReader)
                        Return dsData
                    End Using
                End Using
            Catch
                Return Nothing
            End Try
        End Function
    End Class
End Namespace
