''' <summary>
''' Keeps an ordered list of button slots and combines their ribbon XML. AddAllElements rebuilds the
''' list with slots numbered from 1. GetElementById finds a slot by number and GetElement by
''' zero-based position. GetXML and GetXMLTab join the XML of slots that have a button, one per
''' line, and skip the rest.
''' </summary>
Public Class OutlookButtonsInfo
    Private prvElements As List(Of OutlookButtonInfo)

    Public Sub New()
        prvElements = New List(Of OutlookButtonInfo)
    End Sub

    Public Function GetElementsWithButtons() As OutlookButtonInfo()
        Dim myCurr As OutlookButtonInfo
        Dim myAll As List(Of OutlookButtonInfo)

        myAll = New List(Of OutlookButtonInfo)

        For Each myCurr In prvElements
            If myCurr.HasButton = False Then
            Else
                myAll.Add(myCurr)
            End If
        Next

        Return myAll.ToArray
    End Function
    Public Function GetElements() As OutlookButtonInfo()
        Return prvElements.ToArray
    End Function

    Public Sub ClearElements()
        prvElements.Clear()
    End Sub
    Public Sub AddAllElements(whatMaxId As Integer)
        Dim myIndex As Integer

        ClearElements()

        ' Replaces the whole list: a maximum of 3 gives slots 1, 2 and 3, and 0 or less leaves the
        ' list empty.
        For myIndex = 0 To whatMaxId - 1
            prvElements.Add(New OutlookButtonInfo(myIndex + 1))
        Next
    End Sub

    Public Function GetElementById(whatId As Integer) As OutlookButtonInfo
        Dim myI, myT As Integer

        myT = prvElements.Count

        ' A linear search that returns the first slot with that number, or Nothing if none
        ' matches.
        For myI = 0 To myT - 1
            If prvElements(myI).GetButtonId = whatId Then
                Return prvElements(myI)
            End If
        Next

        Return Nothing
    End Function

    Public Function GetElement(whatPos As Integer) As OutlookButtonInfo
        ' The position is zero-based, so slot 1 is at 0. An index outside the list makes the List
        ' indexer throw.
        Return prvElements(whatPos)
    End Function

    Public Function GetXML() As String
        Dim myCurr As OutlookButtonInfo
        Dim myRes As String

        myRes = ""

        For Each myCurr In prvElements
            If myCurr.HasButton = False Then

            Else
                ' The separator goes only between entries, so the result never starts or ends with
                ' a newline. It is empty when no slot has a button.
                If myRes.Length > 0 Then myRes += vbNewLine
                myRes += myCurr.GetXML
            End If
        Next

        Return myRes
    End Function
    Public Function GetXMLTab() As String
        Dim myCurr As OutlookButtonInfo
        Dim myRes As String

        myRes = ""

        For Each myCurr In prvElements
            If myCurr.HasButton = False Then

            Else
                If myRes.Length > 0 Then myRes += vbNewLine
                myRes += myCurr.GetXMLTab
            End If
        Next

        Return myRes
    End Function

End Class
