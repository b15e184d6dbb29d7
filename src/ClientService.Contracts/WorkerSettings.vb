' Abstract settings base for workers that reads the command table from the "CmdList" section of
' the inherited config reader. CommandList maps each child element's ID attribute to its Cmd
' attribute. StringCommandList builds on it to give a one-line text form. Each call reads the
' section again, so results follow the reader's current content.
Imports ConfigReader.Contracts
Imports System.Xml
Public MustInherit Class WorkerSettings
  Inherits BaseSettings

  Public Function CommandList() As IDictionary(Of Integer, String)
    Try

      Dim iniList As New Dictionary(Of Integer, String)

      Dim items As XmlNode = _ConfigReader.GetSection("CmdList")
      ' Every child must be an element, and every ID must convert with CInt. A missing ID gives an
      ' empty string, which fails. A repeated ID makes Add throw ArgumentException. All of these
      ' errors reach the caller.
      For Each item As XmlElement In items.ChildNodes()
        iniList.Add(CInt(item.GetAttribute("ID")), item.GetAttribute("Cmd"))
      Next
      Return iniList

    Catch
      Throw
    End Try

  End Function

  Public Function StringCommandList() As String
    Try

      Dim listString As String = String.Empty
      ' Rebuilds the dictionary through CommandList, so the same parsing errors are raised here.
      For Each cmdItem As KeyValuePair(Of Integer, String) In CommandList()
        listString = listString & cmdItem.Key.ToString & ":" & cmdItem.Value & ", "
      Next
      ' Cuts the final ", ". {1:"a", 2:"b"} gives "1:a, 2:b", and an empty list gives "".
      Return If(listString.Length > 1, listString.Substring(0, listString.Length - 2), listString)

    Catch
      Throw
    End Try

  End Function

End Class
