' Drives a meter through a TDSPortX port object: it opens a link, confirms the meter model, reads
' stored records, clears memory and sets the meter clock. The constructor resolves a meter ID from
' the meter name through GetData. OpenComPort then probes the port and stores the model number the
' library confirms in CheckStr, which every later storage, clear and read call passes back to the
' library. Callers therefore construct the object, call OpenComPort, run downloads or other
' commands, and finish with CloseCOMPort. Downloaded records are parsed into an eight-column
' DataTable while a progress window shows the count.
Option Explicit On
Imports TDSPortX.TDICLibClass
Imports System.Data.SqlClient

Public Class DownLoadDataClass

  ''' <summary>
  ''' One library port object per instance, shared by every method, so the open or closed state of
  ''' the link persists between calls.
  ''' </summary>
  Private myPort As TDSPortX.TDICLib = New TDSPortX.TDICLibClass
  ''' <summary>
  ''' Zero asks the library to find the port itself; after a successful link this holds the port
  ''' number the library returned.
  ''' </summary>
  Dim inCOMPort As Short
  Dim tS As String
  ''' <summary>
  ''' Holds the meter ID until a model check succeeds, then the model string the library reports,
  ''' which the read and clear calls use.
  ''' </summary>
  Dim CheckStr As String
  Dim MeterID As String
  Dim MeterName As String

  ''' <summary>
  ''' Only looks up the meter ID here; no port is touched until OpenComPort.
  ''' </summary>
  Public Sub New(ByVal MName As String, ByVal COMPort As Short)
    MeterName = MName
    inCOMPort = COMPort

    Dim getMID As New GetData
    MeterID = getMID.getMeterID(MeterName)

  End Sub

  Public Function OpenComPort() As Boolean
    ' CheckStr is reset to the meter ID on each call, so a model confirmed by an earlier
    ' connection does not steer the new probe.
    CheckStr = MeterID

    Dim retbl As Boolean

    ' With port 0 the search may take a while, so a notice owned by the active form stays up until
    ' ComWithMeter returns.
    If inCOMPort = 0 Then
      Dim detectNotice As New Teldalor.DetectComport()
      detectNotice.Owner = System.Windows.Forms.Form.ActiveForm
      detectNotice.TextBox1.Text = MainForm.rm.GetString("MSG_DetectCOM")
      detectNotice.Show()
      retbl = ComWithMeter()
      detectNotice.Close()
    Else
      retbl = ComWithMeter()
    End If


    Return retbl
  End Function

#Region "Private Methods"

  ''' <summary>
  ''' Opens a link and checks the model, returning True only when a model check succeeds; on success
  ''' it updates inCOMPort and CheckStr.
  ''' </summary>
  Private Function ComWithMeter() As Boolean
    Dim tmpPort As Short
    Dim retbl As Boolean = False
    Dim i As Integer

    Dim modelSuffixes() As String
    Try
      ' Any link still open is closed first, and a failed close ends the attempt with False.
      If myPort.TDIC_IsOpened Then
        If Not myPort.TDIC_ClosePort() Then
          Return False
        End If
      End If
      i = 0
      ' Models with two known suffix variants get an ordered list to try, for example "TD4225A"
      ' and then "TD4225C"; every other ID gets one empty suffix and takes the single-candidate
      ' branch.
      Select Case CheckStr
        Case "TD4225"
          modelSuffixes = New String() {"A", "C"}
        Case "TD3215"
          modelSuffixes = New String() {"C", "A"}
        Case "TD3213"
          modelSuffixes = New String() {"C", "A"}
        Case Else
          modelSuffixes = New String() {""}
      End Select

      If modelSuffixes.Length > 1 Then
        retbl = False

        ' At most two variants are tried; a negative port from TDIC_CommWithMeter means no link,
        ' so the next suffix is tried without a model check.
        While (retbl = False) AndAlso (i < 2)
          tmpPort = myPort.TDIC_CommWithMeter(inCOMPort, CheckStr & modelSuffixes(i))
          If tmpPort >= 0 Then
            inCOMPort = tmpPort
            If myPort.TDIC_CheckModelNo(CheckStr & modelSuffixes(i), tmpPort) Then
              retbl = True
              CheckStr = myPort.TDIC_GetModelNo
              Exit While
            Else
              retbl = False
            End If
          End If
          i += 1
        End While
      Else
        ' IDs containing 3026 try the string "TD3026A" before the ID itself, and IDs containing
        ' 3022 try the ID before "TD3018"; other IDs get one attempt.
        If CheckStr.Contains("3026") Then
          tmpPort = myPort.TDIC_CommWithMeter(inCOMPort, "TD3026A")
          If tmpPort < 0 Then
            tmpPort = myPort.TDIC_CommWithMeter(inCOMPort, CheckStr)
          End If
        ElseIf CheckStr.Contains("3022") Then
          tmpPort = myPort.TDIC_CommWithMeter(inCOMPort, CheckStr)
          If tmpPort < 0 Then
            tmpPort = myPort.TDIC_CommWithMeter(inCOMPort, "TD3018")
          End If
        Else
          tmpPort = myPort.TDIC_CommWithMeter(inCOMPort, CheckStr)
        End If
        If tmpPort < 0 Then
          retbl = False
        Else
          inCOMPort = tmpPort

          ' The string used for the model check can differ from the one used to connect: 3250 IDs
          ' check the ID and then "TD3258", 3026 IDs check "TD3018" and then "TD3026A", and 3022
          ' IDs check "TD3018" and then "TD3022".
          If CheckStr.Contains("3250") Then 'TD-3250 2007/09/02 
            If myPort.TDIC_CheckModelNo(CheckStr, tmpPort) Then

              retbl = True
              CheckStr = myPort.TDIC_GetModelNo
            Else
              retbl = False
            End If
            If retbl = False Then
              If myPort.TDIC_CheckModelNo("TD3258", tmpPort) Then
                retbl = True
                CheckStr = myPort.TDIC_GetModelNo
              Else
                retbl = False
              End If
            End If
          ElseIf CheckStr.Contains("3026") Then
            If myPort.TDIC_CheckModelNo("TD3018", tmpPort) Then
              retbl = True
              CheckStr = myPort.TDIC_GetModelNo
            Else
              retbl = False
            End If
            If retbl = False Then
              If myPort.TDIC_CheckModelNo("TD3026A", tmpPort) Then
                retbl = True
                CheckStr = myPort.TDIC_GetModelNo
              Else
                retbl = False
              End If
            End If
          ElseIf CheckStr.Contains("3022") Then
            If myPort.TDIC_CheckModelNo("TD3018", tmpPort) Then
              retbl = True
              CheckStr = myPort.TDIC_GetModelNo
            Else
              retbl = False
            End If
            If retbl = False Then
              If myPort.TDIC_CheckModelNo("TD3022", tmpPort) Then
                retbl = True
                CheckStr = myPort.TDIC_GetModelNo
              Else
                retbl = False
              End If
            End If
          Else
            If myPort.TDIC_CheckModelNo(CheckStr, tmpPort) Then
              retbl = True
              CheckStr = myPort.TDIC_GetModelNo
            Else
              retbl = False
            End If
          End If
        End If
      End If

      Return retbl
    Catch ex As System.Exception
      MessageBox.Show(ex.Message)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Only a port number above zero counts as success here, while ComWithMeter also accepts zero.
  ''' </summary>
  Private Function TestComm() As Boolean
    If (myPort.TDIC_CommWithMeter(inCOMPort, CheckStr) > 0) Then
      Return True
    End If
    Return False
  End Function

#End Region

  ''' <summary>
  ''' Returns True when no port is open, so it can be called more than once.
  ''' </summary>
  Function CloseCOMPort() As Boolean
    If myPort.TDIC_IsOpened Then
      If Not myPort.TDIC_ClosePort Then
        MsgBox("Close the COM port ...Error", MsgBoxStyle.OkOnly, MainForm.rm.GetString("FormTitle"))
        Return False
      End If
    End If

    Return True
  End Function

  Function GetVersion() As String
    Return myPort.TDIC_GetDllVersion
  End Function

  ''' <summary>
  ''' Reads the record count, then fetches records from index 0 upward, stopping at N or at the
  ''' count, whichever is smaller.
  ''' </summary>
  Function getLastNRecord(ByVal N As Short) As DataTable
    Dim i As Integer
    Dim tStr As String = ""
    Dim m_FieldAry() As String
    Dim m_ixDT As New DataTable
    Dim pbarState As DownLoadState = New DownLoadState()

    m_ixDT.Columns.Add("MDate")
    m_ixDT.Columns.Add("MTime")
    m_ixDT.Columns.Add("MType")
    m_ixDT.Columns.Add("MValue1")
    m_ixDT.Columns.Add("MValue2")
    m_ixDT.Columns.Add("MValue3")
    m_ixDT.Columns.Add("MBGType")
    m_ixDT.Columns.Add("MNote")

    Try
      Dim rtn As Integer = myPort.TDIC_ReadStorageNum(CheckStr)
      ' A count of 0 or 65535 is reported as an empty meter, and any negative count as a library
      ' error; both return Nothing without showing the progress window.
      If rtn = 0 OrElse rtn = 65535 Then
        MsgBox(MainForm.rm.GetString("Msg_NoDataInMeter"), MsgBoxStyle.OkOnly, MainForm.rm.GetString("FormTitle"))
        Return Nothing
      ElseIf rtn < 0 Then
        MsgBox(MainForm.rm.GetString("Msg_DllError"), MsgBoxStyle.OkOnly, MainForm.rm.GetString("FormTitle"))
        Return Nothing
      End If

      pbarState.Owner = System.Windows.Forms.Form.ActiveForm 'essential, or the pbarState will be shown behind of parent form.     
      pbarState.Label1.Text = ""
      ' The bar maximum matches the number of reads the loop will make: N = 50 with 12 stored
      ' records gives a maximum of 12, and the loop exits when i reaches 12.
      pbarState.ProgressBar1.Maximum = System.Math.Min(rtn, N)
      pbarState.Show()

      For i = 0 To N - 1
        If i > rtn - 1 Then Exit For

        pbarState.Label1.Text = "Download # " & (i + 1).ToString  '側換標籤文字
        pbarState.ProgressBar1.Value = pbarState.ProgressBar1.Value + 1   '調整play bar的percentage

        Dim row As DataRow = m_ixDT.NewRow
        tStr = myPort.TDIC_ReadStorageData(i, CheckStr)
        ' A blank or "EMPTY" record is skipped after a message, and the loop continues.
        If tStr.Trim <> "" AndAlso tStr.ToUpper <> "EMPTY" AndAlso tStr.Substring(0, 2) <> "-1" Then
          '04/13/2005,06:30 pm,1,165,Gen,0
          m_FieldAry = tStr.Split(",")
          row(0) = m_FieldAry(0)
          ' Keeps characters 0–1 and 3–4 of the time field, so "06:30 pm" becomes "06:30".
          row(1) = m_FieldAry(1).Substring(0, 2) & ":" & m_FieldAry(1).Substring(3, 2)


          ' Record types not listed here still add a row, but with only the date and time set.
          Select Case m_FieldAry(2)
            Case "1" 'Res.
              row(2) = "1" 'MType
              row(3) = m_FieldAry(3) 'MValue1
              row(4) = "0" 'MValue2
              row(5) = "0" 'MValue3
              ' Gen, AC, PC and QC map to MBGType 0 to 3, and only AC and PC are copied into
              ' MNote; any other tag leaves both columns empty.
              Select Case m_FieldAry(4)
                Case "Gen"
                  row(6) = "0"
                  row(7) = "" 'MBGType, MNote
                Case "AC"
                  row(6) = "1" 'MBGType
                  row(7) = "AC"
                Case "PC"
                  row(6) = "2" 'MBGType
                  row(7) = "PC"
                Case "QC"
                  row(6) = "3" 'MBGType
                  row(7) = ""

              End Select
            Case "2" 'Elec.
              row(2) = "2" 'MType
              row(3) = m_FieldAry(3) 'MValue1
              row(4) = m_FieldAry(4) 'MValue2
              row(5) = m_FieldAry(5) 'MValue3
              row(6) = "0" 'MBGType
              row(7) = "" 'MNote

            Case "60", "61" 'FOR TD-3249,TD3227
              row(2) = m_FieldAry(2) 'MType 
              ' Values are parsed with en-US rules so a decimal point works under any system
              ' culture, then scaled by ten: "12.5" is stored as "125".
              row(3) = Convert.ToString(Convert.ToSingle(m_FieldAry(3), New System.Globalization.CultureInfo("en-US")) * 10) 'MValue1
              row(4) = Convert.ToString(Convert.ToSingle(m_FieldAry(4), New System.Globalization.CultureInfo("en-US")) * 10) 'MValue2
              row(5) = "0" 'MValue3 
              row(6) = "0" 'MBGType 
              row(7) = "" 'MNote

          End Select

          m_ixDT.Rows.Add(row)
        Else
          ' A record starting with "-1" throws, and the Catch below closes the progress window and
          ' returns Nothing, discarding rows already read.
          If Left(tStr, 2) = "-1" Then
            Throw New System.Exception
          Else
            MsgBox(MainForm.rm.GetString("Msg_ReadMeterData"), MsgBoxStyle.OkOnly, MainForm.rm.GetString("FormTitle"))
          End If

        End If
      Next

      pbarState.Close()
      Return m_ixDT
    Catch
      MsgBox("GetLastNRecord Error", MsgBoxStyle.OkOnly, MainForm.rm.GetString("FormTitle"))
      pbarState.Close()
      Return Nothing
    End Try
  End Function

  ' for dual user
  Function getLastNRecord(ByVal N As Short, ByVal UserNo As Integer) As DataTable
    Dim i As Integer
    Dim tStr As String = ""
    Dim m_FieldAry() As String
    Dim m_ixDT As New DataTable

    m_ixDT.Columns.Add("MDate")
    m_ixDT.Columns.Add("MTime")
    m_ixDT.Columns.Add("MType")
    m_ixDT.Columns.Add("MValue1")
    m_ixDT.Columns.Add("MValue2")
    m_ixDT.Columns.Add("MValue3")
    m_ixDT.Columns.Add("MBGType")
    m_ixDT.Columns.Add("MNote")

    Dim pbarState As DownLoadState = New DownLoadState()

    Try
      Dim rtn As Integer = myPort.TDIC_ReadStorageNumAdv(CheckStr, UserNo)
      If rtn = 0 OrElse rtn = 65535 Then
        MsgBox(MainForm.rm.GetString("Msg_NoDataInMeter"), MsgBoxStyle.OkOnly, MainForm.rm.GetString("FormTitle"))
        Return Nothing
      ElseIf rtn < 0 Then
        MsgBox(MainForm.rm.GetString("Msg_DllError"), MsgBoxStyle.OkOnly, MainForm.rm.GetString("FormTitle"))
        Return Nothing
      End If

      pbarState.Owner = System.Windows.Forms.Form.ActiveForm 'essential, or the pbarState will be shown behind of parent form.     

      pbarState.Label1.Text = ""
      pbarState.ProgressBar1.Maximum = System.Math.Min(rtn, N)
      pbarState.Show()


      For i = 0 To N - 1

        If i > rtn - 1 Then Exit For

        pbarState.Label1.Text = "Download # " & (i + 1).ToString  '側換標籤文字
        pbarState.ProgressBar1.Value = pbarState.ProgressBar1.Value + 1   '調整play bar的percentage

        Dim row As DataRow = m_ixDT.NewRow
        tStr = myPort.TDIC_ReadStorageDataAdv(CheckStr, 0, UserNo, i)
        ' Here any leading "-" marks a failed record, and it aborts the download through the Catch
        ' just as "-1" does in the overload above.
        If tStr.Trim <> "" AndAlso tStr.ToUpper <> "EMPTY" AndAlso tStr.Substring(0, 1) <> "-" Then
          '04/13/2005,06:30 pm,1,165,Gen,0
          m_FieldAry = tStr.Split(",")
          row(0) = m_FieldAry(0)
          row(1) = m_FieldAry(1).Substring(0, 2) & ":" & m_FieldAry(1).Substring(3, 2)


          Select Case m_FieldAry(2)
            ' Type 6 records match this empty case, so they are added with only the date and time
            ' filled.
            Case "6" 'TD3232 control solution record type

            Case "1" 'Res.
              row(2) = "1" 'MType
              row(3) = m_FieldAry(3) 'MValue1
              row(4) = "0" 'MValue2
              row(5) = "0" 'MValue3
              ' The raw tag is kept as MBGType unless one of the four known tags below replaces it
              ' with a code.
              row(6) = m_FieldAry(4) 'MBGType
              Select Case m_FieldAry(4)
                Case "Gen"
                  row(6) = "0"
                  row(7) = "" 'MBGType, MNote
                Case "AC"
                  row(6) = "1" 'MBGType
                  row(7) = "AC"
                Case "PC"
                  row(6) = "2" 'MBGType
                  row(7) = "PC"
                Case "QC"
                  row(6) = "3" 'MBGType
                  row(7) = ""

              End Select
            Case "2" 'Elec.
              row(2) = "2" 'MType
              row(3) = m_FieldAry(3) 'MValue1
              row(4) = m_FieldAry(4) 'MValue2
              row(5) = m_FieldAry(5) 'MValue3
              row(6) = "0" 'MBGType
              row(7) = "" 'MNote


          End Select

          m_ixDT.Rows.Add(row)
        Else
          '2008/09/26 fix the TD-4257B download exist -1, then program crushed.
          If Left(tStr, 1) = "-" Then
            Throw New System.Exception
          Else
            MsgBox(MainForm.rm.GetString("Msg_ReadMeterData"), MsgBoxStyle.OkOnly, MainForm.rm.GetString("FormTitle"))
          End If
        End If
      Next

      pbarState.Close()
      Return m_ixDT
    Catch
      MsgBox("GetLastNRecord Error", MsgBoxStyle.OkOnly, MainForm.rm.GetString("FormTitle"))
      pbarState.Close()
      Return Nothing
    End Try
  End Function
  ''' <summary>
  ''' Writes the clock and succeeds only if the meter echoes back exactly the locally built
  ''' "yyyy/MM/dd HH:mm" string.
  ''' </summary>
  Function setMeterDateTime(ByVal SYear As Short, ByVal SMonth As Short, ByVal SDay As Short, ByVal SHour As Short, ByVal SMin As Short) As Boolean

    Dim RevDate As String
    Dim SendDate As String

    Try
      RevDate = myPort.TDIC_WriteSysClock(SYear, SMonth, SDay, SHour, SMin)
      ' Each part except the year is padded to two digits, so month 3 and minute 5 become "03" and
      ' "05" to match the echoed format.
      SendDate = Convert.ToString(SYear) & "/" & CoverString2(SMonth.ToString) & "/" & CoverString2(SDay.ToString) & " " & CoverString2(SHour.ToString) & ":" & CoverString2(SMin.ToString)

      If RevDate = SendDate Then
        Return True
      Else
        Return False
      End If
    Catch err As System.Exception
      MessageBox.Show(err.Message)
      Return False
    End Try

  End Function

  ''' <summary>
  ''' Clears all records for the model in CheckStr, so OpenComPort must have run first; exceptions
  ''' are shown and reported as False.
  ''' </summary>
  Public Function ClearMemory() As Boolean
    Try
      If myPort.TDIC_ClearAllMemory(CheckStr) Then
        Return True
      Else
        Return False
      End If
    Catch err As System.Exception
      MessageBox.Show(err.Message)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Passes straight through to the library's HID disconnect, without checking whether a link is
  ''' open.
  ''' </summary>
  Sub DisconnectWithHID()
    myPort.TDIC_DisconnectWithHID()
  End Sub

  ''' <summary>
  ''' Clears only the given user's records, using the same CheckStr model string.
  ''' </summary>
  Public Function ClearMemory(ByVal UserNo As Integer) As Boolean
    Try
      If myPort.TDIC_ClearAllMemoryAdv(CheckStr, UserNo) Then
        Return True
      Else
        Return False
      End If
    Catch err As System.Exception
      MessageBox.Show(err.Message)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Left-pads with zeros to at least two characters: "7" becomes "07" and "" becomes "00", while
  ''' longer strings are returned unchanged.
  ''' </summary>
  Public Function CoverString2(ByVal text As String) As String
    Dim i As Integer = 0
    Dim padded As String = text
    i = text.Length
    While (i <= 1)
      padded = "0" + padded
      i = i + 1
    End While
    Return padded
  End Function


End Class
