' Extension helpers for arrays and lists. AddUnique appends a value to an ArrayList only when it
' is not already present, and creates the list if needed. RemoveItem returns a shorter copy of an
' array without the first element equal to the given item.
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography
Imports System.Xml.Serialization

Module TCM_Extensions


    <Extension()> _
    Public Sub AddUnique(ByRef anArrayList As ArrayList, thisValue As Object)
        ' Because the list is passed ByRef, a Nothing list is replaced in the caller's variable.
        If anArrayList Is Nothing Then
            anArrayList = New ArrayList
            anArrayList.Add(thisValue)
        Else
            If Not anArrayList.Contains(thisValue) Then
                anArrayList.Add(thisValue)
            End If
        End If
    End Sub

    <Extension()> _
    Public Function RemoveItem(Of T)(inArray As T(), delItem As T) As T()
        Dim intUpperBound As Integer = inArray.GetUpperBound(0)
        Dim intLowerBound As Integer = inArray.GetLowerBound(0)
        Dim intNewSize As Integer = intUpperBound - intLowerBound
        ' Example: five elements with bounds 0..4 give tempArray(3), which holds four elements; an
        ' empty array gives an empty tempArray.
        Dim tempArray(Math.Max(intNewSize, 0) - 1) As T

        ' find the entry in the array:
        Dim DeleteIndex As Integer = Array.IndexOf(inArray, delItem)
        ' if not found DeleteIndex = -1
        If DeleteIndex <> -1 Then
            ' copy part before found entry:
            Array.Copy(inArray, 0, tempArray, 0, DeleteIndex)
            ' copy part after found entry:
            Array.Copy(inArray, DeleteIndex + 1, tempArray, DeleteIndex, intUpperBound - DeleteIndex)
            Return tempArray
        Else
            ' When the item is not found, the same array instance is returned.
            Return inArray
        End If
    End Function

End Module
