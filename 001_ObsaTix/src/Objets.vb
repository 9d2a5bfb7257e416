Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.Win32

''' <summary>
''' Helpers shared by both parts: SQL and XML literals, null-safe values, settings in the registry,
''' files, hashing, encryption, signatures, collections.
''' </summary>
Public Module Objets

    Private Const SettingsRoot As String = "Software\VB and VBA Program Settings"
    Private RSAKey As RSACryptoServiceProvider

#Region "Literals and values"
    ''' <summary>Text for a '...' SQL literal: each quote is doubled so it stays a quote.</summary>
    Public Function StrClean(ByVal pValue As Object) As String
        If pValue Is Nothing OrElse IsDBNull(pValue) Then Return ""
        Return CStr(pValue).Replace("'", "''")
    End Function

    ''' <summary>A numeric SQL literal, read with either decimal separator; empty text gives 0, or
    ''' NULL when pNullIfEmpty.</summary>
    Public Function ValClean(ByVal pValue As Object, Optional ByVal pNullIfEmpty As Boolean = False, Optional ByVal pPointDecimal As Boolean = True) As String
        Dim s As String = GetStr(pValue, True)
        If s = "" AndAlso pNullIfEmpty Then Return "NULL"
        Dim d As Double = xVal(s)
        If pPointDecimal Then Return d.ToString("R", Globalization.CultureInfo.InvariantCulture)
        Return d.ToString("R")
    End Function

    ''' <summary>A number read from text with ',' or '.' as decimal separator and spaces ignored.</summary>
    Public Function xVal(ByVal pValue As String) As Double
        If pValue Is Nothing Then Return 0
        Return Val(pValue.Replace(" ", "").Replace(ChrW(160), "").Replace(",", "."))
    End Function

    Public Function GetVal(ByVal pValue As Object, Optional ByVal pDefault As Double = 0) As Double
        If pValue Is Nothing OrElse IsDBNull(pValue) Then Return pDefault
        If TypeOf pValue Is String Then Return xVal(CStr(pValue))
        Return CDbl(pValue)
    End Function

    Public Function GetStr(ByVal pValue As Object, Optional ByVal pTrim As Boolean = False) As String
        If pValue Is Nothing OrElse IsDBNull(pValue) Then Return ""
        If pTrim Then Return pValue.ToString.Trim
        Return pValue.ToString
    End Function

    Public Function GetDate(ByVal pValue As Object, ByVal pDefault As Date) As Date
        If pValue Is Nothing OrElse IsDBNull(pValue) OrElse Not IsDate(pValue) Then Return pDefault
        Return CDate(pValue)
    End Function

    Public Function Min(ByVal a As Double, ByVal b As Double) As Double
        Return Math.Min(a, b)
    End Function

    ''' <summary>A name usable for a column or a file: accents dropped, any other character than a
    ''' letter, a digit or '_' becomes '_'; "" when nothing is left.</summary>
    Public Function CleanNomChamp(ByVal pName As String) As String
        If pName Is Nothing Then Return ""
        Dim sb As New StringBuilder
        For Each c As Char In pName.Trim.Normalize(NormalizationForm.FormD)
            If Globalization.CharUnicodeInfo.GetUnicodeCategory(c) = Globalization.UnicodeCategory.NonSpacingMark Then Continue For
            If (c >= "a"c AndAlso c <= "z"c) OrElse (c >= "A"c AndAlso c <= "Z"c) OrElse Char.IsDigit(c) OrElse c = "_"c Then sb.Append(c) Else sb.Append("_"c)
        Next
        Return sb.ToString
    End Function

    Public Function StrCleanXML(ByVal pValue As String) As String
        If pValue Is Nothing Then Return ""
        Return Security.SecurityElement.Escape(pValue)
    End Function

    ''' <summary>The digits of the text only (with the decimal separators and the sign when
    ''' pKeepDecimalAndSign).</summary>
    Public Function StrOnlyNums(ByVal pValue As String, Optional ByVal pKeepDecimalAndSign As Boolean = False) As String
        Dim sb As New StringBuilder
        For Each c As Char In If(pValue, "")
            If Char.IsDigit(c) OrElse (pKeepDecimalAndSign AndAlso (c = "."c OrElse c = ","c OrElse c = "-"c)) Then sb.Append(c)
        Next
        Return sb.ToString
    End Function

    ''' <summary>Splits a line at each separator outside double quotes; the quotes around a field go,
    ''' a doubled quote inside one stays a quote.</summary>
    Public Function StrSplitWithDblQuote(ByVal pLine As String, ByVal pSeparator As String) As String()
        Dim fields As New List(Of String)
        Dim sb As New StringBuilder
        Dim inQuotes As Boolean = False
        Dim i As Integer = 0
        pLine = If(pLine, "")
        While i < pLine.Length
            If pLine(i) = """"c Then
                If inQuotes AndAlso i + 1 < pLine.Length AndAlso pLine(i + 1) = """"c Then
                    sb.Append(""""c)
                    i += 1
                Else
                    inQuotes = Not inQuotes
                End If
            ElseIf Not inQuotes AndAlso String.CompareOrdinal(pLine, i, pSeparator, 0, pSeparator.Length) = 0 Then
                fields.Add(sb.ToString)
                sb.Length = 0
                i += pSeparator.Length - 1
            Else
                sb.Append(pLine(i))
            End If
            i += 1
        End While
        fields.Add(sb.ToString)
        Return fields.ToArray
    End Function
#End Region

#Region "Settings"
    ''' <summary>Per user setting (HKEY_CURRENT_USER), as GetSetting reads it.</summary>
    Public Function LocalGetSetting(ByVal pAppName As String, ByVal pSection As String, ByVal pKey As String, Optional ByVal pDefault As Object = "") As String
        Return ReadSetting(Registry.CurrentUser, pAppName, pSection, pKey, pDefault)
    End Function

    Public Sub LocalSaveSetting(ByVal pAppName As String, ByVal pSection As String, ByVal pKey As String, ByVal pValue As Object)
        WriteSetting(Registry.CurrentUser, pAppName, pSection, pKey, pValue)
    End Sub

    ''' <summary>Machine-wide setting (HKEY_LOCAL_MACHINE unless another root is given).</summary>
    Public Function GlobalGetSetting(ByVal pAppName As String, ByVal pSection As String, ByVal pKey As String, Optional ByVal pDefault As Object = "", Optional ByVal pRoot As RegistryKey = Nothing) As String
        Return ReadSetting(If(pRoot, Registry.LocalMachine), pAppName, pSection, pKey, pDefault)
    End Function

    Public Sub GlobalSaveSetting(ByVal pAppName As String, ByVal pSection As String, ByVal pKey As String, ByVal pValue As Object, Optional ByVal pRoot As RegistryKey = Nothing)
        WriteSetting(If(pRoot, Registry.LocalMachine), pAppName, pSection, pKey, pValue)
    End Sub

    Private Function ReadSetting(ByVal pRoot As RegistryKey, ByVal pAppName As String, ByVal pSection As String, ByVal pKey As String, ByVal pDefault As Object) As String
        Using k As RegistryKey = pRoot.OpenSubKey(SettingsRoot & "\" & pAppName & "\" & pSection)
            Dim v As Object = If(k Is Nothing, Nothing, k.GetValue(pKey))
            If v Is Nothing Then Return If(pDefault Is Nothing, "", CStr(pDefault))
            Return CStr(v)
        End Using
    End Function

    Private Sub WriteSetting(ByVal pRoot As RegistryKey, ByVal pAppName As String, ByVal pSection As String, ByVal pKey As String, ByVal pValue As Object)
        Using k As RegistryKey = pRoot.CreateSubKey(SettingsRoot & "\" & pAppName & "\" & pSection)
            k.SetValue(pKey, If(pValue Is Nothing, "", CStr(pValue)))
            k.Flush()
        End Using
    End Sub
#End Region

#Region "Files"
    ''' <summary>The whole text of a file. A missing or locked file throws when pRaiseErrors, else
    ''' gives "".</summary>
    Public Function FileRead(ByVal pFileName As String, Optional ByVal pTrim As Boolean = False, Optional ByVal pRaiseErrors As Boolean = True, Optional ByVal pEncoding As Encoding = Nothing, Optional ByVal pShareWrite As Boolean = True) As String
        Try
            Using fs As New FileStream(pFileName, FileMode.Open, FileAccess.Read, If(pShareWrite, FileShare.ReadWrite, FileShare.Read)),
                  sr As New StreamReader(fs, If(pEncoding, Encoding.Default), True)
                Dim s As String = sr.ReadToEnd
                If pTrim Then s = s.Trim
                Return s
            End Using
        Catch ex As Exception
            If pRaiseErrors Then Throw
            Return ""
        End Try
    End Function

    ''' <summary>Writes (or appends) the text to a file. Errors are thrown only when pRaiseErrors.</summary>
    Public Sub FileWrite(ByVal pFileName As String, ByVal pText As String, Optional ByVal pAppend As Boolean = False, Optional ByVal pRaiseErrors As Boolean = False, Optional ByVal pEncoding As Encoding = Nothing)
        Try
            Using sw As New StreamWriter(pFileName, pAppend, If(pEncoding, Encoding.Default))
                sw.Write(pText)
            End Using
        Catch ex As Exception
            If pRaiseErrors Then Throw
        End Try
    End Sub

    ''' <summary>Writes the rows, one a line, fields joined by pSeparator (a field holding the
    ''' separator, a quote or a line break goes in double quotes), after a line of column names when
    ''' pHeader.</summary>
    Public Sub WriteDataTableInFile(ByVal pTable As DataTable, ByVal pWriter As StreamWriter, ByVal pSeparator As String, ByVal pHeader As Boolean)
        If pHeader Then
            pWriter.WriteLine(String.Join(pSeparator, pTable.Columns.Cast(Of DataColumn).Select(Function(c) CsvField(c.ColumnName, pSeparator))))
        End If
        For Each r As DataRow In pTable.Rows
            pWriter.WriteLine(String.Join(pSeparator, r.ItemArray.Select(Function(v) CsvField(GetStr(v), pSeparator))))
        Next
    End Sub

    Public Sub WriteDataTableInFile(ByVal pTable As DataTable, ByVal pFileName As String, ByVal pSeparator As String, ByVal pHeader As Boolean, Optional ByVal pEncoding As Encoding = Nothing, Optional ByVal pAppend As Boolean = False)
        Using sw As New StreamWriter(pFileName, pAppend, If(pEncoding, Encoding.Default))
            WriteDataTableInFile(pTable, sw, pSeparator, pHeader)
        End Using
    End Sub

    Private Function CsvField(ByVal pValue As String, ByVal pSeparator As String) As String
        If pValue.Contains(pSeparator) OrElse pValue.Contains("""") OrElse pValue.Contains(vbCr) OrElse pValue.Contains(vbLf) Then
            Return """" & pValue.Replace("""", """""") & """"
        End If
        Return pValue
    End Function

    ''' <summary>The program's folder, with a trailing separator when pWithSeparator.</summary>
    Public Function AppPath(Optional ByVal pWithSeparator As Boolean = True) As String
        Dim p As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
        If pWithSeparator Then p &= Path.DirectorySeparatorChar
        Return p
    End Function

    ''' <summary>Writes the embedded resource pResourceName of pType's assembly into pFolder, named
    ''' without pType's namespace prefix ("LorriNo.frmSearch.srf" gives frmSearch.srf).</summary>
    Public Sub ExtractRessource(ByVal pResourceName As String, ByVal pFolder As String, ByVal pType As Type)
        Dim fileName As String = pResourceName
        If pType.Namespace IsNot Nothing AndAlso fileName.StartsWith(pType.Namespace & ".") Then fileName = fileName.Substring(pType.Namespace.Length + 1)
        Using res As Stream = pType.Assembly.GetManifestResourceStream(pResourceName)
            If res Is Nothing Then Throw New FileNotFoundException("Ressource introuvable : " & pResourceName)
            Using fs As New FileStream(Path.Combine(pFolder, fileName), FileMode.Create)
                res.CopyTo(fs)
            End Using
        End Using
    End Sub
#End Region

#Region "Hashing, encryption, signatures"
    ''' <summary>MD5 digest of the text (UTF-8) in hexadecimal, lower case unless pUpperCase.</summary>
    Public Function MD5(ByVal pText As String, Optional ByVal pUpperCase As Boolean = False) As String
        Using h = Security.Cryptography.MD5.Create()
            Dim hex As String = BitConverter.ToString(h.ComputeHash(Encoding.UTF8.GetBytes(If(pText, "")))).Replace("-", "")
            Return If(pUpperCase, hex, hex.ToLowerInvariant)
        End Using
    End Function

    ''' <summary>AES with a key made from pKey (SHA-256) and a random IV written before the cipher
    ''' text; the result is Base64.</summary>
    Public Function StrCrypt(ByVal pText As String, ByVal pKey As String) As String
        Using c As Aes = MakeAes(pKey)
            c.GenerateIV()
            Dim data As Byte() = Encoding.UTF8.GetBytes(If(pText, ""))
            Using enc = c.CreateEncryptor
                Dim cipher As Byte() = enc.TransformFinalBlock(data, 0, data.Length)
                Return Convert.ToBase64String(c.IV.Concat(cipher).ToArray)
            End Using
        End Using
    End Function

    ''' <summary>Reverse of StrCrypt with the same key. A text that does not decrypt with that key
    ''' throws when pRaiseErrors, else gives "".</summary>
    Public Function StrDecrypt(ByVal pText As String, ByVal pKey As String, Optional ByVal pRaiseErrors As Boolean = False) As String
        Try
            Dim all As Byte() = Convert.FromBase64String(If(pText, ""))
            Using c As Aes = MakeAes(pKey)
                c.IV = all.Take(16).ToArray
                Using dec = c.CreateDecryptor
                    Return Encoding.UTF8.GetString(dec.TransformFinalBlock(all, 16, all.Length - 16))
                End Using
            End Using
        Catch ex As Exception
            If pRaiseErrors Then Throw
            Return ""
        End Try
    End Function

    Private Function MakeAes(ByVal pKey As String) As Aes
        Dim a As Aes = Aes.Create()
        Using sha = SHA256.Create()
            a.Key = sha.ComputeHash(Encoding.UTF8.GetBytes(If(pKey, "")))
        End Using
        Return a
    End Function

    ''' <summary>Loads the public key (a Base64 key blob) that RSAVerifySignature checks with.</summary>
    Public Sub RSALoadKeys(ByVal pKeyBlob As String)
        Dim k As New RSACryptoServiceProvider
        k.ImportCspBlob(Convert.FromBase64String(pKeyBlob))
        RSAKey = k
    End Sub

    ''' <summary>True only when pSignature (Base64) is the SHA-1 RSA signature of the text (UTF-8)
    ''' made with the private key of the loaded public key.</summary>
    Public Function RSAVerifySignature(ByVal pData As String, ByVal pSignature As String) As Boolean
        Try
            Return RSAKey IsNot Nothing AndAlso RSAKey.VerifyData(Encoding.UTF8.GetBytes(If(pData, "")), CryptoConfig.MapNameToOID("SHA1"), Convert.FromBase64String(pSignature))
        Catch ex As Exception
            Return False
        End Try
    End Function
#End Region

#Region "Other"
    ''' <summary>Empties pDest and fills it with the items of pSource, each under its own key.</summary>
    Public Sub CopyCol(ByVal pSource As Collection, ByVal pDest As Collection)
        Dim info As New Runtime.Serialization.SerializationInfo(GetType(Collection), New Runtime.Serialization.FormatterConverter)
        CType(pSource, Runtime.Serialization.ISerializable).GetObjectData(info, New Runtime.Serialization.StreamingContext)
        Dim keys As String() = CType(info.GetValue("Keys", GetType(String())), String())
        pDest.Clear()
        For i As Integer = 1 To pSource.Count
            If keys(i - 1) Is Nothing Then pDest.Add(pSource(i)) Else pDest.Add(pSource(i), keys(i - 1))
        Next
    End Sub

    ''' <summary>A few lines describing the machine, the system and the process.</summary>
    Public Function GetSystemInfos() As String
        Return "Machine : " & Environment.MachineName & vbCrLf &
            "Utilisateur : " & Environment.UserDomainName & "\" & Environment.UserName & vbCrLf &
            "Système : " & Environment.OSVersion.ToString & If(Environment.Is64BitOperatingSystem, " (64 bits)", " (32 bits)") & vbCrLf &
            "Processus : " & If(Environment.Is64BitProcess, "64 bits", "32 bits") & ", CLR " & Environment.Version.ToString & vbCrLf &
            "Processeurs : " & Environment.ProcessorCount & vbCrLf &
            "Dossier : " & AppPath(False) & vbCrLf &
            "Culture : " & Globalization.CultureInfo.CurrentCulture.Name
    End Function
#End Region

    ''' <summary>Releases a COM object as Marshal.ReleaseComObject does and leaves any other object alone,
    ''' where the framework's call would throw.</summary>
    Public Function ReleaseComObject(ByVal o As Object) As Integer
        If Not System.Runtime.InteropServices.Marshal.IsComObject(o) Then Return 0
        Return System.Runtime.InteropServices.Marshal.ReleaseComObject(o)
    End Function
End Module
