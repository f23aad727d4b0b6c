' Stand-in for the TDSPortX meter driver (its TDICLib interface and TDICLibClass), which the
' program reaches through COM interop on Windows. It plays one meter read from a text file: the
' path in TELDALOR_TDSPORTX, else tdsmeter.txt in the current folder. Lines:
'   port N                   the COM port the meter answers on
'   model NAME               the model it reports, such as TD4225C
'   record U TEXT            a record of user U (1 for a single-user meter), newest first,
'                            such as: record 1 04/13/2005,06:30 pm,1,165,Gen,0
'                            ("record 1 " with no text plays a blank record)
' Reads and clears need the port open and the model found, the clock only the port open;
' otherwise the numbers are negative, the strings "-1" and the clears False.

Public Interface TDICLib
  Function TDIC_CommWithMeter(ByVal ComPort As Short, ByVal ModelNo As String) As Short
  Function TDIC_CheckModelNo(ByVal ModelNo As String, ByVal ComPort As Short) As Boolean
  Function TDIC_GetModelNo() As String
  Function TDIC_IsOpened() As Boolean
  Function TDIC_ClosePort() As Boolean
  Sub TDIC_DisconnectWithHID()
  Function TDIC_GetDllVersion() As String
  Function TDIC_ReadStorageNum(ByVal ModelNo As String) As Integer
  Function TDIC_ReadStorageData(ByVal Index As Integer, ByVal ModelNo As String) As String
  Function TDIC_ReadStorageNumAdv(ByVal ModelNo As String, ByVal UserNo As Integer) As Integer
  Function TDIC_ReadStorageDataAdv(ByVal ModelNo As String, ByVal Mode As Short, ByVal UserNo As Integer, ByVal Index As Integer) As String
  Function TDIC_WriteSysClock(ByVal SYear As Short, ByVal SMonth As Short, ByVal SDay As Short, ByVal SHour As Short, ByVal SMin As Short) As String
  Function TDIC_ClearAllMemory(ByVal ModelNo As String) As Boolean
  Function TDIC_ClearAllMemoryAdv(ByVal ModelNo As String, ByVal UserNo As Integer) As Boolean
End Interface

Public Class TDICLibClass
  Implements TDICLib

  Private meterPort As Short = -1
  Private meterModel As String = ""
  Private records() As List(Of String) = {New List(Of String), New List(Of String), New List(Of String)}
  Private opened As Boolean
  Private clock As String = ""

  Public Sub New()
    Dim path As String = Environment.GetEnvironmentVariable("TELDALOR_TDSPORTX")
    If path Is Nothing Then path = "tdsmeter.txt"
    If Not File.Exists(path) Then Return
    For Each line As String In File.ReadAllLines(path)
      Dim part() As String = line.TrimStart.Split(New Char() {" "c}, 3)
      If part(0) = "port" Then meterPort = Short.Parse(part(1))
      If part(0) = "model" Then meterModel = part(1)
      If part(0) = "record" AndAlso part.Length = 3 Then records(Integer.Parse(part(1))).Add(part(2))
    Next
  End Sub

  Private Function Ready(ByVal ModelNo As String, ByVal UserNo As Integer) As Boolean
    Return opened AndAlso ModelNo = meterModel AndAlso UserNo >= 1 AndAlso UserNo <= 2
  End Function

  ''' <summary>Port 0 searches; the port the meter answered on, or -1.</summary>
  Public Function TDIC_CommWithMeter(ByVal ComPort As Short, ByVal ModelNo As String) As Short Implements TDICLib.TDIC_CommWithMeter
    If meterPort < 0 OrElse (ComPort <> 0 AndAlso ComPort <> meterPort) Then Return -1
    opened = True
    Return meterPort
  End Function

  Public Function TDIC_CheckModelNo(ByVal ModelNo As String, ByVal ComPort As Short) As Boolean Implements TDICLib.TDIC_CheckModelNo
    Return opened AndAlso ComPort = meterPort AndAlso ModelNo = meterModel
  End Function

  Public Function TDIC_GetModelNo() As String Implements TDICLib.TDIC_GetModelNo
    Return If(opened, meterModel, "")
  End Function

  Public Function TDIC_IsOpened() As Boolean Implements TDICLib.TDIC_IsOpened
    Return opened
  End Function

  Public Function TDIC_ClosePort() As Boolean Implements TDICLib.TDIC_ClosePort
    opened = False
    Return True
  End Function

  Public Sub TDIC_DisconnectWithHID() Implements TDICLib.TDIC_DisconnectWithHID
    opened = False
  End Sub

  Public Function TDIC_GetDllVersion() As String Implements TDICLib.TDIC_GetDllVersion
    Return "TDSPortX stand-in " & GetType(TDICLibClass).Assembly.GetName().Version.ToString()
  End Function

  Public Function TDIC_ReadStorageNum(ByVal ModelNo As String) As Integer Implements TDICLib.TDIC_ReadStorageNum
    Return TDIC_ReadStorageNumAdv(ModelNo, 1)
  End Function

  Public Function TDIC_ReadStorageData(ByVal Index As Integer, ByVal ModelNo As String) As String Implements TDICLib.TDIC_ReadStorageData
    Return TDIC_ReadStorageDataAdv(ModelNo, 0, 1, Index)
  End Function

  Public Function TDIC_ReadStorageNumAdv(ByVal ModelNo As String, ByVal UserNo As Integer) As Integer Implements TDICLib.TDIC_ReadStorageNumAdv
    Return If(Ready(ModelNo, UserNo), records(UserNo).Count, -1)
  End Function

  ''' <summary>Index 0 is the newest record; past the last one the answer is EMPTY.</summary>
  Public Function TDIC_ReadStorageDataAdv(ByVal ModelNo As String, ByVal Mode As Short, ByVal UserNo As Integer, ByVal Index As Integer) As String Implements TDICLib.TDIC_ReadStorageDataAdv
    If Not Ready(ModelNo, UserNo) Then Return "-1"
    Return If(Index < records(UserNo).Count, records(UserNo)(Index), "EMPTY")
  End Function

  ''' <summary>Keeps the clock and echoes it as yyyy/MM/dd HH:mm.</summary>
  Public Function TDIC_WriteSysClock(ByVal SYear As Short, ByVal SMonth As Short, ByVal SDay As Short, ByVal SHour As Short, ByVal SMin As Short) As String Implements TDICLib.TDIC_WriteSysClock
    If Not opened Then Return "-1"
    clock = New DateTime(SYear, SMonth, SDay, SHour, SMin, 0).ToString("yyyy/MM/dd HH:mm", Globalization.CultureInfo.InvariantCulture)
    Return clock
  End Function

  Public Function TDIC_ClearAllMemory(ByVal ModelNo As String) As Boolean Implements TDICLib.TDIC_ClearAllMemory
    Return TDIC_ClearAllMemoryAdv(ModelNo, 1) And TDIC_ClearAllMemoryAdv(ModelNo, 2)
  End Function

  Public Function TDIC_ClearAllMemoryAdv(ByVal ModelNo As String, ByVal UserNo As Integer) As Boolean Implements TDICLib.TDIC_ClearAllMemoryAdv
    If Not Ready(ModelNo, UserNo) Then Return False
    records(UserNo).Clear()
    Return True
  End Function
End Class
