Imports SharedObjects
Imports Xunit

Public Class EmployeeSearchResultsTests
    <Fact>
    Public Sub AddReturnsTheIndexOfEachEmployee()
        Dim results As New EmployeeSearchResults
        Dim first As New Employee(6541695, 654, "Jones", "Indiana")
        Dim second As New Employee(8465465, 322, "Smith", "Bubba")
        ' Add returns the zero-based position of the new item, so two adds give 0 and then 1, and
        ' indexing returns the same instances.
        Assert.Equal(0, results.Add(first))
        Assert.Equal(1, results.Add(second))
        Assert.Same(first, results(0))
        Assert.Same(second, results(1))
    End Sub
End Class
