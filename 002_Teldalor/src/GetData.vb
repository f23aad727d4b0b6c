''' <summary>
''' Reads the meter list, Meters.txt beside the program: one "meter name,meter ID" a line.
''' </summary>
Public Class GetData

  Private Function readMeterList() As String()()
    Dim path As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Meters.txt")
    Dim list As New List(Of String())
    For Each line As String In IO.File.ReadAllLines(path)
      If line.Contains(",") AndAlso Not line.StartsWith("#") Then list.Add(line.Split(","c))
    Next
    Return list.ToArray
  End Function

  Public Function getMeterNames() As String()
    Return Array.ConvertAll(readMeterList(), Function(f) f(0).Trim)
  End Function

  ''' <summary>
  ''' The meter ID of a meter name; an unknown name gives "".
  ''' </summary>
  Public Function getMeterID(ByVal MeterName As String) As String
    For Each f As String() In readMeterList()
      If f(0).Trim = MeterName Then Return f(1).Trim
    Next
    Return ""
  End Function

End Class
