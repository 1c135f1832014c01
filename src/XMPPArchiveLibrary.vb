Imports System.IO

''' <summary>
''' One user's archived messages that match a query, in time order, read back from the log
''' files under ArchiveRoot (a folder per peer JID), and the page of them that a query answers.
''' </summary>
Public Class XMPPArchiveLibrary
    Public ArchiveRoot As String
    Public Results As New DataTable
    ''' <summary>
    ''' The last row of the page, counted from iTop.
    ''' </summary>
    Public iLast As Integer
    Private m_iTop As Integer

    Public Sub New()
        For Each sColumn As String In {"Id", "UID", "JId", "Action", "Body"}
            Results.Columns.Add(sColumn)
        Next
        Results.Columns.Add("Time", GetType(Date))
    End Sub

    ''' <summary>
    ''' The first row of the page. Setting it makes the page run to the last row.
    ''' </summary>
    Public Property iTop As Integer
        Get
            Return m_iTop
        End Get
        Set(ByVal iValue As Integer)
            m_iTop = iValue
            iLast = Results.Rows.Count - 1 - iValue
        End Set
    End Property

    ''' <summary>
    ''' Loads the messages exchanged with sWith (a bare JID matches all its resources; empty
    ''' matches every peer) between dateStart and dateEnd (UTC, either may be Nothing), at most
    ''' iMax unless it is negative. Action is "to" for a message that the user sent to the peer,
    ''' "from" for one that the peer sent.
    ''' </summary>
    Public Function LoadByJID(ByVal sWith As String, ByVal dateStart As Date?, ByVal dateEnd As Date?, ByVal iMax As Integer) As Integer
        Dim oRows As New List(Of Object())
        Results.Clear()
        If Directory.Exists(ArchiveRoot) Then
            For Each sFolder As String In Directory.GetDirectories(ArchiveRoot)
                Dim sPeer As String = Path.GetFileName(sFolder).Trim("["c, "]"c).Replace("#", "/")
                If Not String.IsNullOrEmpty(sWith) AndAlso Not String.Equals(If(sWith.Contains("/"), sPeer, XMPPJID.GetRawJID(sPeer)), sWith, StringComparison.OrdinalIgnoreCase) Then
                    Continue For
                End If
                For Each sFile As String In Directory.GetFiles(sFolder, "*.log").OrderBy(Function(s) s)
                    For Each sLine As String In File.ReadAllLines(sFile).Where(Function(s) s.Trim() <> "")
                        Dim oDoc As New Xml.XmlDocument With {.XmlResolver = Nothing}
                        oDoc.LoadXml(sLine)
                        Dim oEntry As Xml.XmlElement = oDoc.DocumentElement
                        Dim dateTime As Date = New Date(1970, 1, 1).AddSeconds(CDbl(oEntry.GetAttribute("s")))
                        If (dateStart.HasValue AndAlso dateTime < dateStart.Value) OrElse (dateEnd.HasValue AndAlso dateTime > dateEnd.Value) Then
                            Continue For
                        End If
                        oRows.Add({oEntry.GetAttribute("id"), oEntry.GetAttribute("uid"), sPeer, If(oEntry.Name = "from", "to", "from"), oEntry.InnerText, dateTime})
                    Next
                Next
            Next
        End If
        For Each oRow As Object() In oRows.OrderBy(Function(o) CDate(o(5)))
            If iMax >= 0 AndAlso Results.Rows.Count >= iMax Then
                Exit For
            End If
            Results.Rows.Add(oRow)
        Next
        Return Results.Rows.Count
    End Function

    Public Function GetFirstIndex() As Integer
        Return iTop
    End Function

    Public Function Count() As Integer
        Return Results.Rows.Count
    End Function

    ''' <summary>
    ''' The Id of the page's first row, "" past the end.
    ''' </summary>
    Public Function GetFirst() As String
        Return GetId(iTop)
    End Function

    ''' <summary>
    ''' The Id of the page's last row, "" past the end.
    ''' </summary>
    Public Function GetLast() As String
        Return GetId(iTop + iLast)
    End Function

    Private Function GetId(ByVal iIndex As Integer) As String
        If iIndex < 0 OrElse iIndex >= Count() Then
            Return ""
        End If
        Return CStr(Results.Rows(iIndex)("Id"))
    End Function
End Class
