Public Class WebAppTests

    Private Shared Function Body(answer As String) As String
        Return answer.Substring(answer.IndexOf(vbCrLf & vbCrLf) + 4)
    End Function

    <Fact>
    Public Sub TableListingReadsNorthwind()
        Using server As New RunningServer()
            File.WriteAllText(server.Folder() & "table.shtml", "<% webapp2 %>")
            Assert.Equal("ALFKI,Alfreds Futterkiste,Maria Anders,Berlin,Germany,<br>" &
                         "ANATR,Ana Trujillo Emparedados y helados,Ana Trujillo,Mexico D.F.,Mexico,<br>" &
                         "AROUT,Around the Horn,Thomas Hardy,London,UK,<br>",
                         Body(server.Get("table.shtml?table_name=Customers")))
            Assert.Equal("", Body(server.Get("table.shtml?table_name=")))
            Assert.StartsWith("1,Chai,", Body(server.Get("table.shtml?table_name=Products")))
        End Using
    End Sub
End Class
