Imports OBRIVIA.Data
Imports OBRIVIA.Exceptions
Imports OBRIVIA.Utilities.General

Namespace OBRIVIA.Environment
    Partial Public Class ModuleDefinition
        Private _options As BaseCollection

        ''' <summary>An option of the module beyond the modules table (table moduleoptions): those of charts
        ''' and feeds. Nothing when the module does not set it; read once when first asked.</summary>
        Private Function ModuleOption(name As String) As Object
            If _options Is Nothing Then
                Dim read As New BaseCollection()
                Using dm As New DataManager(ConnectionStringCollection.ConfigurationId)
                    Dim rows = dm.DataTable("select * from [moduleoptions] where [modulename] = @ModuleName", New BaseCollection From {{"ModuleName", ModuleName}})
                    If rows Is Nothing Then Throw New LocalizedException(dm.LastException, "The options of module " & ModuleName & " could not be read.")
                    For Each row As DataRow In rows.Rows
                        For Each column As DataColumn In rows.Columns
                            If Not IsDBNull(row(column)) Then read(column.ColumnName) = row(column)
                        Next
                    Next
                End Using
                _options = read
            End If
            Dim value As Object = Nothing
            Return If(_options.TryGetValue(name, value), value, Nothing)
        End Function

        ''' <summary>The chart's settings (a record of chartsettings).</summary>
        Public ReadOnly Property ChartSettingName As String
            Get
                Return Convert.ToString(ModuleOption("chartsettingname"))
            End Get
        End Property

        ''' <summary>The chart's type (bar, line, pie...).</summary>
        Public ReadOnly Property ChartTypeId As String
            Get
                Return Convert.ToString(ModuleOption("charttypeid"))
            End Get
        End Property

        ''' <summary>The column of the query that holds the labels.</summary>
        Public ReadOnly Property Labels As String
            Get
                Return Convert.ToString(ModuleOption("labels"))
            End Get
        End Property

        ''' <summary>The column of the query that holds the series.</summary>
        Public ReadOnly Property Series As String
            Get
                Return Convert.ToString(ModuleOption("series"))
            End Get
        End Property

        ''' <summary>The column of the query that holds the values.</summary>
        Public ReadOnly Property ChartValues As String
            Get
                Return Convert.ToString(ModuleOption("chartvalues"))
            End Get
        End Property

        Public ReadOnly Property ChartBackground As String
            Get
                Return Convert.ToString(ModuleOption("chartbackground"))
            End Get
        End Property

        Public ReadOnly Property ChartBorder As String
            Get
                Return Convert.ToString(ModuleOption("chartborder"))
            End Get
        End Property

        ''' <summary>The type of each query of a mixed chart, separated by "|".</summary>
        Public ReadOnly Property MixedChartTypes As String
            Get
                Return Convert.ToString(ModuleOption("mixedcharttypes"))
            End Get
        End Property

        ''' <summary>The label of each query of a mixed chart, separated by "|".</summary>
        Public ReadOnly Property MixedChartLabels As String
            Get
                Return Convert.ToString(ModuleOption("mixedchartlabels"))
            End Get
        End Property

        Public ReadOnly Property ChartLineBorderDash As Boolean
            Get
                Return CBool(If(ModuleOption("chartlineborderdash"), False))
            End Get
        End Property

        Public ReadOnly Property ChartLineFill As Boolean
            Get
                Return CBool(If(ModuleOption("chartlinefill"), False))
            End Get
        End Property

        ''' <summary>How long (seconds) the browser may keep the chart's values.</summary>
        Public ReadOnly Property Cache As Integer
            Get
                Return CInt(If(ModuleOption("cache"), 0))
            End Get
        End Property

        ''' <summary>Params of the module, as name=value pairs separated by spaces ({fields} of the record filled in by the caller).</summary>
        Public ReadOnly Property Params As String
            Get
                Return Convert.ToString(ModuleOption("params"))
            End Get
        End Property

        ''' <summary>The XSL file (under the files root) that transforms the feed's XML into HTML; none shows the XML.</summary>
        Public ReadOnly Property TransformFilePath As String
            Get
                Return Convert.ToString(ModuleOption("transformfilepath"))
            End Get
        End Property
    End Class
End Namespace

Namespace OBRIVIA.Configuration.Tokens
    Partial Public Class ConfToken
        ''' <summary>The application's address as the browser reaches it (scheme, host and the site's root).</summary>
        Public ReadOnly Property AppFullPath As String
            Get
                Dim root = ResolveUrl("~/")
                Dim ctx = HttpContext.Current
                Return If(ctx Is Nothing, root, ctx.Request.Url.GetLeftPart(UriPartial.Authority) & root)
            End Get
        End Property
    End Class
End Namespace

Namespace OBRIVIA.Data
    Partial Public Class DataManager
        ''' <summary>All rows of a query; Nothing with LastException on an error.</summary>
        Public Function DataSet(sql As String) As DataSet
            Return DataSet(sql, 0, 0, Nothing)
        End Function
    End Class
End Namespace

Namespace OBRIVIA.Objects
    Partial Public Class EntityObject
        ''' <summary>The record's row as a data set of one table (without rows when the record is new).</summary>
        Public Function GetData() As DataSet
            Dim ds = Datamanager.DataSet("select * from [" & Settings.TableName & "] where " & If(IsNew, "1 = 0", ObjectWhere), 0, 1, Nothing)
            If ds Is Nothing Then Throw New LocalizedException(Datamanager.LastException, "The record could not be read.")
            Return ds
        End Function
    End Class

    Partial Public Class EntityCollection
        ''' <summary>How many records the collection has (its where and the user's visibility filter).</summary>
        Public ReadOnly Property Count As Integer
            Get
                Dim result = Datamanager.RecordCount(RecordsSQL(Nothing, Nothing), Nothing)
                If result < 0 Then Throw New LocalizedException(Datamanager.LastException, "The records of " & Settings.ObjectName & " could not be counted.")
                Return result
            End Get
        End Property
    End Class
End Namespace

Namespace OBRIVIA.Utilities.General
    Partial Public NotInheritable Class Util
        ''' <summary>The XML document at an address of this machine: a file (a path under the files root, an absolute
        ''' path or a file:// address) or an http address of the machine itself. Any other address is refused.</summary>
        Public Shared Function GetXMLFromUrl(url As String) As Xml.XmlDocument
            Dim address As Uri = Nothing
            If Not Uri.TryCreate(url, UriKind.Absolute, address) Then address = New Uri(Web.GlobalVars.ConfToken.MapPath(url))
            If address.IsUnc OrElse Not (address.IsFile OrElse address.IsLoopback) Then Throw New LocalizedException("The address " & url & " is not on this machine.")
            Dim doc As New Xml.XmlDocument()
            Using reader = Xml.XmlReader.Create(address.AbsoluteUri, New Xml.XmlReaderSettings With {.DtdProcessing = Xml.DtdProcessing.Ignore})
                doc.Load(reader)
            End Using
            Return doc
        End Function

        ''' <summary>An XML text transformed by an XSL file of the server (no scripts, no document()) with the given params and extension objects.</summary>
        Public Shared Function GetHtmlFromXML(xslPath As String, args As Xml.Xsl.XsltArgumentList, xmlText As String) As String
            Dim transform As New Xml.Xsl.XslCompiledTransform()
            Using xsl = Xml.XmlReader.Create(xslPath)
                transform.Load(xsl, Xml.Xsl.XsltSettings.Default, Nothing)
            End Using
            Using input = Xml.XmlReader.Create(New IO.StringReader(xmlText)), output As New IO.StringWriter()
                Using writer = Xml.XmlWriter.Create(output, transform.OutputSettings)
                    transform.Transform(input, args, writer, Nothing)
                End Using
                Return output.ToString()
            End Using
        End Function

        ''' <summary>Writes each table of a data set to a worksheet of a new spreadsheet (xlsx) at path, with the column
        ''' names as its first row; False when there is no table to write.</summary>
        Public Shared Function DataSetToExcel(path As String, ds As DataSet) As Boolean
            If ds Is Nothing OrElse ds.Tables.Count = 0 Then Return False
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(path))
            IO.File.Delete(path)
            Using package As New OfficeOpenXml.ExcelPackage(New IO.FileInfo(path))
                For Each table As DataTable In ds.Tables
                    Dim sheet = package.Workbook.Worksheets.Add(table.TableName)
                    sheet.Cells(1, 1).LoadFromDataTable(table, True)
                    For i = 0 To table.Columns.Count - 1
                        If table.Columns(i).DataType Is GetType(Date) Then sheet.Column(i + 1).Style.Numberformat.Format = "yyyy-mm-dd"
                    Next
                Next
                package.Save()
            End Using
            Return True
        End Function
    End Class
End Namespace
