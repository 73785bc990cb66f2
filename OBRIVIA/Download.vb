Imports OBRIVIA.Data
Imports OBRIVIA.Utilities.General

Namespace OBRIVIA.Utilities
    ''' <summary>A link that downloads a file of the server until it expires (table downloads); the start
    ''' serves it at api.axd/download/{token}.</summary>
    Public Class Download
        Public Property Path As String
        Public Property DeleteAfterDownload As Boolean
        Public Property ExpiredDate As Date = Date.Now.AddHours(1)

        ''' <summary>Registers the file and answers its link (inline: shown by the browser rather than saved).</summary>
        Public Function GetLink(Optional inline As Boolean = False, Optional fileName As String = Nothing) As String
            Dim token = Guid.NewGuid().ToString("N")
            Using dm As New DataManager(ConnectionStringCollection.ConfigurationId)
                If Not dm.Execute("insert into [downloads] ([token], [path], [filename], [inline], [deleteafterdownload], [expires]) values (@Token, @Path, @FileName, @Inline, @DeleteAfter, @Expires)",
                                  New BaseCollection From {{"Token", token}, {"Path", Path}, {"FileName", If(fileName, IO.Path.GetFileName(Path))}, {"Inline", inline},
                                                           {"DeleteAfter", DeleteAfterDownload}, {"Expires", ExpiredDate}}) Then Throw dm.LastException
            End Using
            Return "api.axd/download/" & token
        End Function

        ''' <summary>The file of a link that has not expired (Nothing for another); a file to delete after
        ''' the download is read and deleted, and so is its link.</summary>
        Public Shared Function Take(token As String, ByRef fileName As String, ByRef inline As Boolean) As Byte()
            Using dm As New DataManager(ConnectionStringCollection.ConfigurationId)
                Dim args As New BaseCollection From {{"Token", token}}
                Dim rows = dm.DataTable("select * from [downloads] where [token] = @Token and [expires] >= NOW()", args)
                If rows Is Nothing OrElse rows.Rows.Count = 0 OrElse Not IO.File.Exists(rows.Rows(0)("path").ToString()) Then Return Nothing
                Dim row = rows.Rows(0)
                Dim bytes = IO.File.ReadAllBytes(row("path").ToString())
                fileName = row("filename").ToString()
                inline = CBool(row("inline"))
                If CBool(row("deleteafterdownload")) Then
                    IO.File.Delete(row("path").ToString())
                    dm.Execute("delete from [downloads] where [token] = @Token", args)
                End If
                Return bytes
            End Using
        End Function
    End Class
End Namespace
