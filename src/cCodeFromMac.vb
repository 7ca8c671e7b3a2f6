Option Strict Off
Option Explicit On

Imports Microsoft.win32
Imports System
Imports System.IO
Imports System.Security.Cryptography
Imports System.Collections
Imports System.Text.RegularExpressions

Imports System.Management
Imports System.Management.Instrumentation

''' <summary>
''' Builds a machine identifier (PCID) from network adapter MAC addresses and the Windows ProductId,
''' and keeps it encrypted in MacKey.dat next to the application. All of the work happens in the
''' constructor, so PCID and ProdID are final once New returns.
''' </summary>
Public Class cCodeFromMac
   ''' <summary>
   ''' MACs found on this machine at construction, each stored as both key and value, filled by
   ''' GetMacs before any comparison with the file.
   ''' </summary>
   Private ReadOnly m_arrGotMacs As New Hashtable
   ''' <summary>
   ''' Current PCID in four-character groups joined by dashes, such as "ABCD-EF01-2345-6789". It is
   ''' set by MakeNewPCID or by a KEY line in the file, and GenMacFile writes whatever it holds at
   ''' call time.
   ''' </summary>
   Private m_szKey As String = String.Empty
   ''' <summary>
   ''' Filled only from a PRODID line read out of MacKey.dat, never from the registry, so ProdID
   ''' reflects what was stored earlier.
   ''' </summary>
   Private ReadOnly m_szProdID As String = String.Empty

   ''' <summary>
   ''' Key passed to DesEncryption for every line, set in the constructor before any read or write
   ''' so both directions use the same value.
   ''' </summary>
   Private ReadOnly m_szEncKey As String

   ''' <summary>
   ''' Rewrites MacKey.dat from scratch as an optional PRODID line, one MAC line per table entry,
   ''' then a KEY line. Each line is "TAG", Chr(3), value, encrypted separately, which is exactly
   ''' what the constructor parses back.
   ''' </summary>
   Private Sub GenMacFile(ByVal szAppPath As String, ByVal szProdID As String, ByVal arrMacs As Hashtable)

      Dim enc As String
      Dim szFile As String = szAppPath & "MacKey.dat"

      ' Deleting first means an empty PCID leaves no file at all, so the next start takes the "No
      ' MacKey" path again.
      cUtilities.DeleteFile(szFile)

      cLog.Log(szAppPath, cLog.eLogType.eLicenceInfo, "In GenMacFile PRODID: " & szProdID & " PCID: " & PCID)

      If PCID.Length > 0 Then
         Dim SW As StreamWriter = cUtilities.OpenStreamWriter(szFile, False, False)

         If SW IsNot Nothing Then
            If szProdID IsNot Nothing AndAlso szProdID.Length > 0 Then
               ' The reader splits on Chr(3) and accepts only two parts, so a value containing
               ' Chr(3) would be logged as invalid when read back.
               enc = DesEncryption.Encrypt("PRODID" & Chr(3) & szProdID, m_szEncKey)
               Try
                  SW.WriteLine(enc)
               Catch ex As Exception

               End Try
            End If

            ' Nothing is passed when the machine has no usable MACs, giving a file with only
            ' PRODID and KEY lines.
            If arrMacs IsNot Nothing Then
               For Each dict As DictionaryEntry In arrMacs
                  enc = DesEncryption.Encrypt("MAC" & Chr(3) & dict.Value, m_szEncKey)
                  Try
                     SW.WriteLine(enc)
                  Catch ex As Exception

                  End Try
               Next
            End If

            ' KEY is always written, so MakeNewPCID or the file load must have set m_szKey before
            ' this call.
            enc = DesEncryption.Encrypt("KEY" & Chr(3) & m_szKey, m_szEncKey)
            Try
               SW.WriteLine(enc)
            Catch ex As Exception

            End Try
         Else
            cLog.Log(szAppPath, cLog.eLogType.eLicenceInfo, "In GenMacFile Failed To Open File")
         End If

         cUtilities.CloseStreamWriter(SW)
      Else
         cLog.Log(szAppPath, cLog.eLogType.eLicenceInfo, "In GenMacFile NO PCID")
      End If
   End Sub

   ''' <summary>
   ''' Sets m_szKey. It derives from the first adapter MAC only when MACs were found, bForceNew is
   ''' False and Licence.Lic exists, so any forced call gets a random GUID-based key.
   ''' </summary>
   Private Sub MakeNewPCID(ByVal szAppPath As String, ByVal bForceNew As Boolean)
      Dim szKey As String
      Dim szTemp As String
      Dim c As Char
      Dim bDoNew As Boolean = False

      If m_arrGotMacs.Count > 0 Then
         If bForceNew = False Then
            If cUtilities.FileExists(szAppPath & "Licence.Lic") Then
               bDoNew = True
            End If
         End If
      End If

      If bDoNew = True Then
         cLog.Log(szAppPath, cLog.eLogType.eLicenceInfo, "MakeNewPCID - CreatePCIDFromMAC")
         ' This can return an empty string when no adapter has a usable MAC, leaving PCID empty
         ' and GenMacFile writing nothing.
         m_szKey = CreatePCIDFromMAC(szAppPath)
      Else
         ' With the default GUID format, removing the dashes leaves 32 hex characters, which is
         ' more than the 16 needed.
         szKey = System.Guid.NewGuid.ToString.ToUpper
         szKey = szKey.Replace("-", "")

         If szKey.Length < 16 Then
            szKey &= System.Guid.NewGuid.ToString.ToUpper
            szKey = szKey.Replace("-", "")
         End If


         m_szKey = String.Empty
         szTemp = String.Empty

         ' Characters are grouped in fours with dashes between groups. After the fourth group the
         ' key is 19 long (16 + 3 dashes) and the loop stops, so "0123456789ABCDEF..." becomes
         ' "0123-4567-89AB-CDEF".
         For Each c In szKey
            szTemp &= c
            If szTemp.Length >= 4 Then
               If m_szKey.Length > 0 Then m_szKey &= "-"
               m_szKey &= szTemp
               szTemp = String.Empty
            End If

            If m_szKey.Length = 19 Then
               Exit For
            End If
         Next

         cLog.Log(szAppPath, cLog.eLogType.eLicenceInfo, "MakeNewPCID - New: " & PCID)
      End If
   End Sub

   ''' <summary>
   ''' Clears arrMacs and refills it with distinct colon-separated MAC strings from
   ''' AdapterInfo.IPInfo, keeping only those with more than two parts other than "00".
   ''' </summary>
   Private Sub GetMacs(ByVal szAppPath As String, ByRef arrMacs As Hashtable)

      Dim info As New AdapterInfo.IPInfo
      Dim szMac As String


      arrMacs.Clear()

      cLog.Log(szAppPath, cLog.eLogType.eLicenceInfo, "Start GetMACS")

      If info.GetInterfaceInfo(szAppPath, cLog.eLogType.eNONE) Then
         Dim arr As ArrayList = info.GetInterfaces

         For Each rec As AdapterInfo.IPInfo.cInterfaceInfoRec In arr
            If rec IsNot Nothing Then
               If rec.MacAddress.Length > 0 Then
                  szMac = rec.MacAddress
                  If szMac IsNot Nothing Then
                     If szMac.Length > 0 Then
                        cLog.Log(szAppPath, cLog.eLogType.eLicenceInfo, "Got MAC: " & szMac & _
                                 " Name: " & rec.InterFaceName & _
                                 " Stat: " & CInt(rec.OperationalStatus).ToString & _
                                 " Type: " & CInt(rec.NetworkInterfaceType).ToString & " WireLess: " & rec.WireLess.ToString)

                        Dim iCnt As Integer = 0
                        ' An address without colons splits into one part, so iCnt stays 0 and it
                        ' is rejected. "00:1A:2B:00:00:01" has three non-"00" parts and is kept,
                        ' while "00:00:00:00:00:01" has one and is dropped.
                        Dim arrStr() As String = szMac.Split(":"c)
                        If arrStr.Length > 1 Then
                           For Each szStr As String In arrStr
                              If szStr IsNot Nothing Then
                                 If szStr <> "00" Then
                                    iCnt += 1
                                 End If
                              End If
                           Next
                        End If

                        If iCnt > 2 Then
                           If arrMacs.ContainsKey(szMac) = False Then
                              arrMacs.Add(szMac, szMac)
                           End If
                        End If
                     End If
                  End If
               End If
            End If
         Next
      End If


   End Sub

   ''' <summary>
   ''' Gathers current MACs and the registry ProductId, then either creates MacKey.dat or loads it
   ''' and decides whether to keep its key, record new MACs, or issue a new key.
   ''' </summary>
   Public Sub New(ByVal szAppPath As String)
      Dim szLine As String
      Dim szProdID As String
      Dim SR As StreamReader

      m_szEncKey = "ENCRYPTION_KEY_PLACEHOLDER"
      GetMacs(szAppPath, m_arrGotMacs)
      ' This is the current registry value. It is compared with ProdID, the value from the file,
      ' and it is also what GenMacFile writes.
      szProdID = cUtilities.GetRegValueString("HKEY_LOCAL_MACHINE\Software\Microsoft\Windows NT\CurrentVersion", "ProductId")

      If cUtilities.FileExists(szAppPath & "MacKey.dat") = False Then
         cLog.Log(szAppPath, cLog.eLogType.eLicenceInfo, "No MacKey")
         ' Passing bForceNew False lets an existing Licence.Lic lead to the MAC-derived key
         ' instead of a random one.
         MakeNewPCID(szAppPath, False)
         GenMacFile(szAppPath, szProdID, m_arrGotMacs)
      Else
         cLog.Log(szAppPath, cLog.eLogType.eLicenceInfo, "Got MacKey")
         Dim arrFileMacs As New Hashtable

         SR = cUtilities.OpenFileStreamReader(szAppPath & "MacKey.dat")
         If SR IsNot Nothing Then
            szLine = String.Empty
            m_szKey = String.Empty

            ' szLine starts empty rather than Nothing, so the loop runs at least once. It ends
            ' when ReadLine returns Nothing at end of file.
            While szLine IsNot Nothing
               szLine = SR.ReadLine
               If szLine IsNot Nothing Then
                  If szLine.Length > 0 Then
                     szLine = DesEncryption.Decrypt(szLine, m_szEncKey)
                     Dim arrLine() As String = szLine.Split(Chr(3))
                     ' Lines that do not split into exactly two parts are logged and skipped. For
                     ' repeated KEY or PRODID lines, the last one read wins.
                     If arrLine.Length = 2 Then
                        Dim szValue As String = arrLine(1)
                        If szValue IsNot Nothing AndAlso szValue.Length > 0 Then
                           Select Case arrLine(0)
                              Case "MAC"
                                 If arrFileMacs.ContainsKey(szValue) = False Then
                                    arrFileMacs.Add(szValue, szValue)
                                    cLog.Log(szAppPath, cLog.eLogType.eLicenceInfo, "Got FileMac: " & szValue)
                                 End If

                              Case "KEY"
                                 m_szKey = szValue
                                 cLog.Log(szAppPath, cLog.eLogType.eLicenceInfo, "Got Key: " & szValue)

                              Case "PRODID"
                                 m_szProdID = szValue
                                 cLog.Log(szAppPath, cLog.eLogType.eLicenceInfo, "Got ProdID: " & szValue)

                              Case Else
                                 cLog.Log(szAppPath, cLog.eLogType.eLicenceInfo, "Got Unknown: " & szLine)
                           End Select
                        End If
                     Else
                        cLog.Log(szAppPath, cLog.eLogType.eLicenceInfo, "Invalid Bit Length: " & arrLine.Length.ToString & " Line: " & szLine)
                     End If
                  End If
               End If
            End While
         Else
            cLog.Log(szAppPath, cLog.eLogType.eLicenceInfo, "Failed To Open MacKey")
         End If

         cUtilities.CloseStreamReader(SR)

         ' A file without a KEY line is treated like a corrupt file: a fresh random key is made
         ' and the file rewritten from current MACs.
         If m_szKey.Length = 0 Then
            cLog.Log(szAppPath, cLog.eLogType.eLicenceInfo, "No Key From File")
            MakeNewPCID(szAppPath, True)
            GenMacFile(szAppPath, szProdID, m_arrGotMacs)
         Else
            ' With no current MACs, the stored ProductId is the only check. If the registry has
            ' none, the file key is kept unchecked.
            If m_arrGotMacs.Count = 0 Then
               cLog.Log(szAppPath, cLog.eLogType.eLicenceInfo, "No Macs Use ProdID: " & szProdID)
               If szProdID.Length > 0 Then
                  If ProdID = szProdID Then
                     cLog.Log(szAppPath, cLog.eLogType.eLicenceInfo, "ProdID Match OK")
                  Else
                     cLog.Log(szAppPath, cLog.eLogType.eLicenceInfo, "No ProdID Match : " & szProdID & " <> " & ProdID)

                     MakeNewPCID(szAppPath, True)
                     ' Nothing is passed because there are no current MACs to record.
                     GenMacFile(szAppPath, szProdID, Nothing)
                  End If
               Else
                  cLog.Log(szAppPath, cLog.eLogType.eLicenceInfo, "No Macs No Prod IDS")
               End If
            Else
               cLog.Log(szAppPath, cLog.eLogType.eLicenceInfo, "Got " & m_arrGotMacs.Count.ToString & " Macs FileMacs: " & arrFileMacs.Count.ToString)

               ' One current MAC that is already in the file is enough to keep the stored key.
               ' Current MACs missing from the file are collected for adding.
               Dim bGotMac As Boolean = False
               Dim arrAddedMacs As New Hashtable

               For Each Dict As DictionaryEntry In m_arrGotMacs
                  If arrFileMacs.ContainsKey(Dict.Value) Then
                     bGotMac = True
                     cLog.Log(szAppPath, cLog.eLogType.eLicenceInfo, "MAC Match: " & Dict.Value)
                  Else
                     If arrAddedMacs.ContainsKey(Dict.Value) = False Then
                        arrAddedMacs.Add(Dict.Value, Dict.Value)
                        cLog.Log(szAppPath, cLog.eLogType.eLicenceInfo, "New Mac: " & Dict.Value)
                     End If
                  End If
               Next

               If bGotMac Then
                  ' The file is rewritten with the union of stored and current MACs, so MACs of
                  ' removed adapters stay in it and the key is unchanged.
                  If arrAddedMacs.Count > 0 Then
                     cLog.Log(szAppPath, cLog.eLogType.eLicenceInfo, "Adding " & arrAddedMacs.Count.ToString & " New Macs")
                     For Each Dict As DictionaryEntry In arrAddedMacs
                        If arrFileMacs.ContainsKey(Dict.Value) = False Then
                           arrFileMacs.Add(Dict.Value, Dict.Value)
                        End If
                     Next

                     GenMacFile(szAppPath, szProdID, arrFileMacs)
                  End If
               Else
                  ' No current MAC appears in the file, so the forced call always takes the
                  ' random-GUID path and the file is rebuilt from current MACs only.
                  cLog.Log(szAppPath, cLog.eLogType.eLicenceInfo, "No Valid Macs")
                  MakeNewPCID(szAppPath, True)
                  GenMacFile(szAppPath, szProdID, m_arrGotMacs)
               End If

            End If
         End If

      End If

      If PCID.Length = 0 Then
         cLog.Log(szAppPath, cLog.eLogType.eLicenceInfo, "No PCID Got At All")
      End If

   End Sub

   Public ReadOnly Property ProdID As String
      Get
         If m_szProdID Is Nothing Then
            Return String.Empty
         Else
            Return m_szProdID
         End If
      End Get
   End Property

   ''' <summary>
   ''' Uses the only interface's MAC or the first non-empty one, without GetMacs' filtering. It
   ''' strips dashes and colons, uppercases, doubles the text and takes 16 characters.
   ''' "00:1A:2B:3C:4D:5E" gives "001A2B3C4D5E001A2B3C4D5E", then "001A-2B3C-4D5E-001A".
   ''' </summary>
   Private Function CreatePCIDFromMAC(ByVal szAppPath As String) As String
      Dim szMac As String = String.Empty
      Dim szPCID As String = String.Empty

      Dim szTemp As String = String.Empty
      Dim c As Char

      Dim szStr As String = String.Empty

      Dim info As New AdapterInfo.IPInfo

      If info.GetInterfaceInfo(szAppPath, cLog.eLogType.eNONE) Then
         Dim arr As ArrayList = info.GetInterfaces

         ' A single interface is used even when its MAC is empty, and the length check below then
         ' returns an empty string.
         If arr.Count = 1 Then
            Dim rec As AdapterInfo.IPInfo.cInterfaceInfoRec

            rec = CType(arr(0), AdapterInfo.IPInfo.cInterfaceInfoRec)
            szMac = rec.MacAddress
         Else
            For Each rec As AdapterInfo.IPInfo.cInterfaceInfoRec In arr
               If rec.MacAddress.Length > 0 Then
                  szMac = rec.MacAddress
                  Exit For
               End If
            Next
         End If
      End If

      If szMac.Length = 0 Then Return String.Empty

      For Each c In szMac
         If CStr(c) <> "-" And CStr(c) <> ":" Then
            szStr &= CStr(c)
         End If
      Next

      szStr = szStr.ToUpper
      szStr &= szStr

      ' A stripped MAC shorter than 8 characters doubles to fewer than 16, and the result stays
      ' empty.
      If szStr.Length >= 16 Then
         If szStr.Length > 16 Then szStr = Mid(szStr, 1, 16)

         szPCID = String.Empty
         szPCID &= szStr.Substring(0, 4) & "-"
         szPCID &= szStr.Substring(4, 4) & "-"
         szPCID &= szStr.Substring(8, 4) & "-"
         szPCID &= szStr.Substring(12, 4)
      End If

      Return szPCID
   End Function

   Public ReadOnly Property PCID As String
      Get
         If m_szKey Is Nothing Then
            Return String.Empty
         Else
            Return m_szKey
         End If
      End Get
   End Property
End Class
