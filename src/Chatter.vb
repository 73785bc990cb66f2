Imports OBRIVIA.Objects
Imports OBRIVIA.Objects.Settings
Imports OBRIVIA.Exceptions
Imports System.Text.RegularExpressions
Imports OBRIVIA.Web
Imports OBRIVIA.Localization
Imports Config
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Mails
Imports App.Strings

''' <summary>
''' Reads, posts, edits and deletes chat messages attached to one record of a configured object, and
''' builds the list of people who can be mentioned in them. Each method finds the target record
''' through two lookups: the table name comes from GlobalVars.ConfToken, and the key column comes
''' from a per-object configuration row (concfg). It then checks rights on the message entity, and
''' for reads and posts also on the target record. SetMessage and UpdateMessage follow the same
''' sequence: write the message, store attachments through DocumentManager, and reload the row into
''' a MessageResult. When the configuration flags allow it, they then record notification rows for
''' mentioned users and mail them a filled template. UpdateMessage and DeleteMessage also run one
''' extra SQL statement built from the message text as it was before the change.
''' </summary>
Public Class Chatter

#Region "Get Methods"

    ''' <summary>
    ''' Flat, serializable copy of one message row as returned to callers. Text fields come from
    ''' ToString, so a DBNull column becomes an empty string rather than Nothing.
    ''' </summary>
    <Serializable>
    Public Class MessageResult
        ''' <summary>
        ''' Filled with Guid.Parse on the key column, so a key that is not a GUID makes the whole
        ''' call fail through the outer catch.
        ''' </summary>
        Public messageId As Guid
        Public avatar As String
        Public author As String
        Public userOwner As String
        Public insertionDate As DateTime
        Public content As String
        ''' <summary>
        ''' Second form of the message text, written from the ContentMarked argument beside the
        ''' plain content.
        ''' </summary>
        Public contentMarked As String
        ''' <summary>
        ''' Holds the parent message key as text; it is an empty string for top-level messages,
        ''' because SetMessage writes the parent column only for replies.
        ''' </summary>
        Public parentMessage As String
        ''' <summary>
        ''' Converted with Convert.ToInt16, so a count above 32767 raises an OverflowException that
        ''' ends up in the method's catch.
        ''' </summary>
        Public attachmentsCount As Integer
        Public loginOwner As String
        ''' <summary>
        ''' Starts as an empty list and is never filled by the methods in this class;
        ''' attachmentsCount carries the number from the row instead.
        ''' </summary>
        Public attachments As List(Of DocumentManager.DocumentResult) = New List(Of DocumentManager.DocumentResult)
    End Class

    ''' <summary>
    ''' Returns at most 5000 messages for the record identified by ObjectName and ObjectId. It
    ''' requires the caller to be able to view both the message collection and the target record.
    ''' </summary>
    Public Shared Function GetMessages(ObjectName As String, ObjectId As String) As List(Of MessageResult)
        Try
            ' Table name of the target object, used only to prefix the filter that loads the
            ' target record.
            Dim tblName As String = GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).TableName
            ' Loads the chatter configuration row for this object; its key-column field and flag
            ' fields drive every other lookup in the method.
            Dim concfg As New EntityObject(StringTable.LookupString712(), StringTable.GetText249() & ObjectName & StringTable.GetText081(), GlobalVars.ConfToken)
            ' Filter is table name, fragment, configured key column, fragment, id, closing
            ' fragment. Single quotes in the id are doubled, so O'Neil becomes O''Neil inside the
            ' quoted value. The record is loaded only for its CanView check.
            Dim destObject As New EntityObject(ObjectName, tblName & StringTable.GetText287() & concfg(StringTable.LookupString713()).ToString & StringTable.GetText099() & Replace(ObjectId, "'", "''") & StringTable.GetText081(), GlobalVars.ConfToken)
            ' Unfiltered message entity, used for its collection rights and as the source of the
            ' data view.
            Dim data As New EntityObject(StringTable.LookupString714(), GlobalVars.ConfToken)

            ' Both checks must pass. The warning thrown otherwise is caught by the catch below and
            ' goes through ThrowLocalizedException like any other error.
            If data.CanViewCollection AndAlso destObject.CanView Then
                ' Rows 0 to 5000 of a named view, filtered by a format string with the object name
                ' as {0} and the escaped id as {1}. Messages beyond that window are not returned.
                Dim dt As DataTable = data.GetDataView(StringTable.LookupString715(), 0, 5000, String.Format(StringTable.LookupString716(), ObjectName, Replace(ObjectId, "'", "''")), StringTable.GetText002(), StringTable.GetText002(), Nothing)
                Dim result As New List(Of MessageResult)
                For Each ch As DataRow In dt.Rows
                    ' For a row with no owning user, the row is patched in memory: one column gets
                    ' the login value as text and the avatar column gets a fixed placeholder.
                    ' Nothing is written back to the database.
                    If IsDBNull(ch(StringTable.LookupString717())) Then
                        ch(StringTable.LookupString718()) = Convert.ToString(ch(StringTable.LookupString719()))
                        ch(StringTable.LookupString720()) = StringTable.LookupString721()
                    End If

                    ' Each row maps column by column into a MessageResult. The patched row above
                    ' therefore yields the placeholder avatar and an empty userOwner.
                    result.Add(New MessageResult() With {
                               .messageId = Guid.Parse(ch(StringTable.LookupString722()).ToString),
                               .avatar = ch(StringTable.LookupString720()).ToString,
                               .author = ch(StringTable.LookupString723()).ToString,
                               .userOwner = ch(StringTable.LookupString717()).ToString,
                               .loginOwner = ch(StringTable.LookupString719()).ToString,
                               .insertionDate = Convert.ToDateTime(ch(StringTable.LookupString724())),
                               .content = ch(StringTable.LookupString725()).ToString,
                               .contentMarked = ch(StringTable.LookupString726()).ToString,
                               .parentMessage = ch(StringTable.LookupString727()).ToString,
                               .attachmentsCount = Convert.ToInt16(ch(StringTable.LookupString728()))})
                Next

                Return result
            Else
                ' Raised when either permission check fails, with a warning severity and an extra
                ' text argument.
                Throw New LocalizedException(StringTable.LookupString729(), LocalizedException.SeverityTypes.WARNING, StringTable.GetText122())
            End If
        Catch ex As Exception
            ' Every exception from the Try, including the permission warning above, is handed to
            ' ThrowLocalizedException with ERR severity.
            Exceptions.LocalizedException.ThrowLocalizedException(ex, LocalizedException.SeverityTypes.ERR, Nothing)
        End Try
    End Function

#End Region

#Region "Set Methods"

    ''' <summary>
    ''' One uploaded file: a file name and its content as a base64 string, passed unchanged to
    ''' DocumentManager.SetDocument.
    ''' </summary>
    Public Class Attachment
        Public Property name As String
        Public Property base64 As String
    End Class

    ''' <summary>
    ''' Creates a message on a record, or a reply when DestinationParentMessage has a value. After
    ''' the insert it adds attachments, reloads the row, and optionally notifies and mails the
    ''' mentioned users. ChatterLink is rewritten locally before it goes into the mail.
    ''' </summary>
    Public Shared Function SetMessage(DestinationObjectName As String, DestinationObjectId As String, DestinationParentMessage As Guid?, Content As String, Attachments As Attachment(), ContentMarked As String, Mentions As String, ChatterLink As String) As MessageResult
        Try
            Dim tblName As String = GlobalVars.ConfToken.ObjectsConfiguration(DestinationObjectName).TableName
            Dim concfg As New EntityObject(StringTable.LookupString712(), StringTable.GetText249() & DestinationObjectName & StringTable.GetText081(), GlobalVars.ConfToken)
            Dim destObject As New EntityObject(DestinationObjectName, tblName & StringTable.GetText287() & concfg(StringTable.LookupString713()).ToString & StringTable.GetText099() & Replace(DestinationObjectId, "'", "''") & StringTable.GetText081(), GlobalVars.ConfToken)
            Dim data As New EntityObject(StringTable.LookupString714(), GlobalVars.ConfToken)

            ' Needs insert rights on messages plus view rights on the target record; otherwise the
            ' warning at the end of the method is thrown.
            If data.CanInsert AndAlso destObject.CanView Then
                ' With no parent, the message is tied to the object name and id. A reply sets only
                ' the parent column, so it reaches the record through its parent.
                If IsNothing(DestinationParentMessage) Then
                    data(StringTable.LookupString730()) = DestinationObjectName
                    data(StringTable.LookupString731()) = DestinationObjectId
                Else
                    data(StringTable.LookupString727()) = DestinationParentMessage
                End If

                data(StringTable.LookupString725()) = Content
                data(StringTable.LookupString726()) = ContentMarked
                ' Owner and login always come from the current user's security context, not from
                ' the arguments.
                data(StringTable.LookupString717()) = GlobalVars.ConfToken.UserSecurity.UserId

                data(StringTable.LookupString719()) = GlobalVars.ConfToken.UserSecurity.UserName

                ' After a successful Insert, data's key column holds the new message id. The
                ' attachment and reload steps below need that id, which is why they must come
                ' after this call.
                If data.Insert(True, Nothing, Nothing) Then
                    If Attachments IsNot Nothing AndAlso Attachments.Count > 0 Then
                        For Each att As Attachment In Attachments
                            ' Each file is stored against the message entity and the new message
                            ' id. An exception from one file leaves the message and earlier files
                            ' stored and skips everything after it.
                            DocumentManager.SetDocument(StringTable.LookupString714(), data(StringTable.LookupString722()).ToString, att.name, StringTable.GetText239(), att.base64, Nothing, Nothing, Nothing, StringTable.LookupString732(), False, False, GlobalVars.ConfToken, StringTable.GetText002())
                        Next
                    End If

                    ' Reloads the new row through the same view GetMessages uses, so view-supplied
                    ' columns such as avatar, author and attachment count are filled. With no row,
                    ' ch stays an empty MessageResult with Guid.Empty and Nothing fields.
                    Dim dt As DataTable = data.GetDataView(StringTable.LookupString715(), 0, 5000, String.Format(StringTable.LookupString733(), data(StringTable.LookupString722()).ToString), StringTable.GetText002(), StringTable.GetText002(), Nothing)
                    Dim ch As New MessageResult
                    If dt.Rows.Count > 0 Then
                        ch = New MessageResult() With {
                                   .messageId = Guid.Parse(dt.Rows(0)(StringTable.LookupString722()).ToString),
                                   .avatar = dt.Rows(0)(StringTable.LookupString720()).ToString,
                                   .author = dt.Rows(0)(StringTable.LookupString723()).ToString,
                                   .userOwner = dt.Rows(0)(StringTable.LookupString717()).ToString,
                                   .loginOwner = dt.Rows(0)(StringTable.LookupString719()).ToString,
                                   .insertionDate = Convert.ToDateTime(dt.Rows(0)(StringTable.LookupString724())),
                                   .content = dt.Rows(0)(StringTable.LookupString725()).ToString,
                                   .contentMarked = dt.Rows(0)(StringTable.LookupString726()).ToString,
                                   .parentMessage = dt.Rows(0)(StringTable.LookupString727()).ToString,
                                   .attachmentsCount = Convert.ToInt16(dt.Rows(0)(StringTable.LookupString728()))}
                    End If

                    ' Mentions is parsed only when the notification flag or the mail flag is set;
                    ' otherwise the list stays empty and the whole mention block is skipped. Each
                    ' element is read by name below: an id member for notifications and an email
                    ' member for mail.
                    Dim objMentions As New List(Of Object)
                    ' The two configuration fields are used directly as Booleans: the first
                    ' enables notification rows, the second enables mail.
                    If concfg(StringTable.LookupString734()) OrElse concfg(StringTable.LookupString735()) Then
                        objMentions = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of Object))(Mentions)
                    End If
                    If objMentions.Count > 0 Then
                        Dim ti As New Localization.Translator
                        ' Reloads the target record so its configured description can be parsed
                        ' against its own field values for the subject.
                        Dim userObj As New EntityObject(DestinationObjectName, concfg(StringTable.LookupString713()).ToString & StringTable.GetText099() & Replace(DestinationObjectId, "'", "''") & StringTable.GetText081(), GlobalVars.ConfToken)
                        ' A blank subject field in the configuration gives the translated object
                        ' description parsed against the record. Otherwise the subject is the
                        ' value of the target record's column named by that field.
                        Dim msgSubject As Object = If(Util.IsBlank(concfg(StringTable.LookupString607())), userObj.ParseString(ti.Translate(userObj.Configuration.ParsedDescription, eTranslation_Areas.ObjectConfiguration), False).ToString, destObject(concfg(StringTable.LookupString607())))

                        ' The final subject is a translated canned prefix followed by the subject
                        ' from above; notifications and mails share it.
                        Dim msgAsuntoPrincipal As String = ti.Translate(StringTable.LookupString737(), eTranslation_Areas.CannedResponses) & msgSubject

                        If concfg(StringTable.LookupString734()) Then
                            Dim moNotify As New EntityObject(StringTable.LookupString738(), GlobalVars.ConfToken)
                            ' A fresh GUID key is generated here and copied into every recipient
                            ' row, which is what ties the recipients to this notification.
                            moNotify(StringTable.LookupString669()) = Guid.NewGuid.ToString
                            moNotify(StringTable.LookupString607()) = msgAsuntoPrincipal
                            moNotify(StringTable.LookupString739()) = Content
                            moNotify(StringTable.LookupString740()) = DateTime.Now
                            ' The notification expires seven days after the moment it was created.
                            moNotify(StringTable.LookupString741()) = DateTime.Now.AddDays(7)
                            moNotify(StringTable.LookupString742()) = StringTable.LookupString743()
                            moNotify(StringTable.LookupString744()) = 0
                            moNotify(StringTable.LookupString745()) = DateTime.Now
                            moNotify(StringTable.LookupString746()) = StringTable.LookupString747()
                            moNotify(StringTable.GetText033()) = DestinationObjectName
                            ' Stores the same filter string used to load destObject, so the
                            ' notification keeps a way back to the record.
                            moNotify(StringTable.GetText365()) = (tblName & StringTable.GetText287() & concfg(StringTable.LookupString713()).ToString & StringTable.GetText099() & Replace(DestinationObjectId, "'", "''") & StringTable.GetText081())
                            moNotify(StringTable.GetText144()) = StringTable.LookupString748()
                            moNotify(StringTable.CachedString749()) = StringTable.GetText368()
                            ' Recipient rows are written only if the notification header was
                            ' inserted.
                            If moNotify.InsertProcess(moNotify.TableName, ObjectSettings.eUpdateType.Standard, StringTable.GetText002()) Then
                                ' One recipient row per mention element, with no de-duplication:
                                ' an id listed twice produces two rows.
                                For Each objRelation As Object In objMentions
                                    Dim moNotifyTo As New EntityObject(StringTable.CachedString750(), GlobalVars.ConfToken)
                                    moNotifyTo(StringTable.LookupString669()) = moNotify(StringTable.LookupString669())
                                    moNotifyTo(StringTable.LookupString617()) = objRelation(StringTable.LookupString697()).ToString
                                    moNotifyTo.InsertProcess(moNotifyTo.TableName, ObjectSettings.eUpdateType.Standard, StringTable.GetText002())
                                Next
                            End If
                        End If

                        ' The mail branch runs independently of the notification branch; both can
                        ' run for one message.
                        If concfg(StringTable.LookupString735()) Then


                            ' With the app setting present and non-blank, the link is rebuilt as
                            ' markup: the setting value and the caller's link fill a format
                            ' string, followed by a translated label. Without the setting, the
                            ' link becomes the empty text so its placeholder is cleared.
                            If Config.AppSettings.Contains(StringTable.LookupString648()) AndAlso Not Util.IsBlank(Config.AppSettings(StringTable.LookupString648()).Value) Then
                                Dim prefix As String = Config.AppSettings(StringTable.LookupString648()).Value
                                ChatterLink = StringTable.CachedString751() & String.Format(StringTable.CachedString752(), prefix, ChatterLink) & StringTable.CachedString753() & ti.Translate(StringTable.CachedString754(), eTranslation_Areas.CannedResponses) & StringTable.CachedString755()
                            Else
                                ChatterLink = StringTable.GetText002()
                            End If

                            ' Images are resolved to server paths and embedded as base64, so the
                            ' mail carries them inline. The first image comes from a value held by
                            ' the data manager.
                            Dim currentPos As String = Util.imgPathToB64(GlobalVars.ConfToken.MapPath(data.DataManager.GetValue(StringTable.CachedString756(), Nothing)))
                            ' Uses the avatar of the reloaded message. When the reload found no
                            ' row, ch.avatar is Nothing here.
                            Dim destAvatar As String = Util.imgPathToB64(GlobalVars.ConfToken.MapPath(ch.avatar))
                            Dim chatterLogo As String = Util.imgPathToB64(GlobalVars.ConfToken.MapPath(StringTable.CachedString757()))
                            ' The mail body template text is read from the data manager.
                            Dim template As String = CStr(data.DataManager.GetValue(StringTable.CachedString758(), Nothing))

                            ' String.Replace swaps every occurrence of each placeholder, and a
                            ' placeholder missing from the template is simply left out. The order
                            ' of the chained calls does not matter unless a replacement value
                            ' contains another placeholder.
                            template = template.Replace(StringTable.CachedString759(), currentPos).Replace(StringTable.CachedString760(), chatterLogo).Replace(StringTable.CachedString761(), ti.Translate(StringTable.CachedString762(), eTranslation_Areas.CannedResponses))
                            ' The author placeholder gets the reloaded author name followed by a
                            ' translated suffix.
                            template = template.Replace(StringTable.CachedString763(), destAvatar).Replace(StringTable.CachedString764(), ch.author & ti.Translate(StringTable.CachedString765(), eTranslation_Areas.CannedResponses))
                            template = template.Replace(StringTable.CachedString766(), ChatterLink).Replace(StringTable.CachedString767(), ti.Translate(StringTable.CachedString768(), eTranslation_Areas.CannedResponses))

                            ' Sends one mail per mention that has a non-blank email, all with the
                            ' same subject and body.
                            For Each objMail As Object In objMentions
                                If Not Util.IsBlank(objMail(StringTable.CachedString769())) Then
                                    ' Each send is wrapped on its own, so one failed address
                                    ' neither stops the other mails nor fails the posted message.
                                    Try
                                        Mail.SendTemplateMail(CStr(objMail(StringTable.CachedString769())), msgAsuntoPrincipal, template, StringTable.GetText002(), StringTable.GetText002())
                                    Catch ex As Exception

                                    End Try
                                End If
                            Next
                        End If
                    End If

                    ' Returned once the message is stored, whatever happened with notifications
                    ' and mail.
                    Return ch
                Else
                    ' Reached when Insert returns False rather than throwing.
                    Throw New LocalizedException(StringTable.CachedString770(), LocalizedException.SeverityTypes.ERR, Nothing)
                End If
            Else
                Throw New LocalizedException(StringTable.CachedString771(), LocalizedException.SeverityTypes.WARNING, StringTable.GetText122())
            End If
        Catch ex As Exception
            Exceptions.LocalizedException.ThrowLocalizedException(ex, LocalizedException.SeverityTypes.ERR, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Replaces the text of an existing message and may add attachments, then reloads it and
    ''' repeats the mention handling from SetMessage. Its parameter order differs from SetMessage.
    ''' Only update rights on the message are checked here; the target record is loaded but its view
    ''' right is not tested.
    ''' </summary>
    Public Shared Function UpdateMessage(MessageId As String, Content As String, Attachments As Attachment(), ContentMarked As String, Mentions As String, DestinationObjectName As String, DestinationObjectId As String, ChatterLink As String) As MessageResult
        Try
            Dim tblName As String = GlobalVars.ConfToken.ObjectsConfiguration(DestinationObjectName).TableName
            Dim concfg As New EntityObject(StringTable.LookupString712(), StringTable.GetText249() & DestinationObjectName & StringTable.GetText081(), GlobalVars.ConfToken)
            ' Loads the one message whose key matches MessageId, with single quotes doubled.
            Dim data As New EntityObject(StringTable.LookupString714(), String.Format(StringTable.LookupString733(), Replace(MessageId.ToString, "'", "''")), GlobalVars.ConfToken)
            ' Used below only as the source of the configured subject column.
            Dim destObject As New EntityObject(DestinationObjectName, tblName & StringTable.GetText287() & concfg(StringTable.LookupString713()).ToString & StringTable.GetText099() & Replace(DestinationObjectId, "'", "''") & StringTable.GetText081(), GlobalVars.ConfToken)
            If data.CanUpdate Then
                ' The text before the edit is kept because the SQL statement below needs it after
                ' the row has been overwritten.
                Dim currContent As String = CStr(data(StringTable.LookupString725()))
                data(StringTable.LookupString725()) = Content
                data(StringTable.LookupString726()) = ContentMarked
                ' Attachments are only added; files already on the message are left as they are.
                If data.Update(True, Nothing, Nothing) Then
                    If Attachments IsNot Nothing AndAlso Attachments.Count > 0 Then
                        For Each att As Attachment In Attachments
                            DocumentManager.SetDocument(StringTable.LookupString714(), data(StringTable.LookupString722()).ToString, att.name, StringTable.GetText239(), att.base64, Nothing, Nothing, Nothing, StringTable.LookupString732(), False, False, GlobalVars.ConfToken, StringTable.GetText002())
                        Next
                    End If
                    ' Reloads the edited row so the returned object reflects view-computed columns
                    ' such as the attachment count.
                    Dim dt As DataTable = data.GetDataView(StringTable.LookupString715(), 0, 5000, String.Format(StringTable.LookupString733(), data(StringTable.LookupString722()).ToString), StringTable.GetText002(), StringTable.GetText002(), Nothing)
                    Dim ch As New MessageResult
                    If dt.Rows.Count > 0 Then
                        ch = New MessageResult() With {
                                   .messageId = Guid.Parse(dt.Rows(0)(StringTable.LookupString722()).ToString),
                                   .avatar = dt.Rows(0)(StringTable.LookupString720()).ToString,
                                   .author = dt.Rows(0)(StringTable.LookupString723()).ToString,
                                   .userOwner = dt.Rows(0)(StringTable.LookupString717()).ToString,
                                   .loginOwner = dt.Rows(0)(StringTable.LookupString719()).ToString,
                                   .insertionDate = Convert.ToDateTime(dt.Rows(0)(StringTable.LookupString724())),
                                   .content = dt.Rows(0)(StringTable.LookupString725()).ToString,
                                   .contentMarked = dt.Rows(0)(StringTable.LookupString726()).ToString,
                                   .parentMessage = dt.Rows(0)(StringTable.LookupString727()).ToString,
                                   .attachmentsCount = Convert.ToInt16(dt.Rows(0)(StringTable.LookupString728()))}

                    End If

                    ' Format with the object name as {0}, a record filter as {1} built with
                    ' different fragments than the load filters, and the previous text with
                    ' doubled quotes as {2}. The statement runs only after a successful update.
                    Dim sqlUpdare As String = String.Format(StringTable.CachedString772(), DestinationObjectName, tblName & StringTable.GetText287() & concfg(StringTable.LookupString713()).ToString & StringTable.CachedString773() & Replace(DestinationObjectId, "'", "''") & StringTable.GetText082(), Replace(currContent, "'", "''"))
                    ' Runs through the data manager directly rather than through EntityObject, so
                    ' the entity's permission checks do not apply to it.
                    data.DataManager.ExecuteSql(sqlUpdare)

                    ' Mentions are handled on every edit, so each edit creates new notification
                    ' rows and mails for whatever list the caller passes.
                    Dim objMentions As New List(Of Object)
                    If concfg(StringTable.LookupString734()) OrElse concfg(StringTable.LookupString735()) Then
                        objMentions = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of Object))(Mentions)
                    End If
                    If objMentions.Count > 0 Then
                        Dim ti As New Localization.Translator
                        ' Unlike SetMessage, this filter carries the table-name prefix.
                        Dim userObj As New EntityObject(DestinationObjectName, tblName & StringTable.GetText287() & concfg(StringTable.LookupString713()).ToString & StringTable.GetText099() & Replace(DestinationObjectId, "'", "''") & StringTable.GetText081(), GlobalVars.ConfToken)
                        Dim msgSubject As Object = If(Util.IsBlank(concfg(StringTable.LookupString607())), userObj.ParseString(ti.Translate(userObj.Configuration.ParsedDescription, eTranslation_Areas.ObjectConfiguration), False).ToString, destObject(concfg(StringTable.LookupString607())))

                        Dim msgAsuntoPrincipal As String = ti.Translate(StringTable.LookupString737(), eTranslation_Areas.CannedResponses) & msgSubject
                        If concfg(StringTable.LookupString734()) Then
                            Dim moNotify As New EntityObject(StringTable.LookupString738(), GlobalVars.ConfToken)
                            moNotify(StringTable.LookupString669()) = Guid.NewGuid.ToString
                            moNotify(StringTable.LookupString607()) = msgAsuntoPrincipal
                            moNotify(StringTable.LookupString739()) = Content
                            moNotify(StringTable.LookupString740()) = DateTime.Now
                            moNotify(StringTable.LookupString741()) = DateTime.Now.AddDays(7)
                            moNotify(StringTable.LookupString742()) = StringTable.LookupString743()
                            moNotify(StringTable.LookupString744()) = 0
                            moNotify(StringTable.LookupString745()) = DateTime.Now
                            moNotify(StringTable.LookupString746()) = StringTable.LookupString747()
                            moNotify(StringTable.GetText033()) = DestinationObjectName
                            moNotify(StringTable.GetText365()) = (tblName & StringTable.GetText287() & concfg(StringTable.LookupString713()).ToString & StringTable.GetText099() & Replace(DestinationObjectId, "'", "''") & StringTable.GetText081())
                            moNotify(StringTable.GetText144()) = StringTable.LookupString748()
                            moNotify(StringTable.CachedString749()) = StringTable.GetText368()
                            ' Same as in SetMessage: recipient rows depend on the header insert
                            ' succeeding.
                            If moNotify.InsertProcess(moNotify.TableName, ObjectSettings.eUpdateType.Standard, StringTable.GetText002()) Then
                                For Each objRelation As Object In objMentions
                                    Dim moNotifyTo As New EntityObject(StringTable.CachedString750(), GlobalVars.ConfToken)
                                    moNotifyTo(StringTable.LookupString669()) = moNotify(StringTable.LookupString669())
                                    moNotifyTo(StringTable.LookupString617()) = objRelation(StringTable.LookupString697()).ToString
                                    moNotifyTo.InsertProcess(moNotifyTo.TableName, ObjectSettings.eUpdateType.Standard, StringTable.GetText002())
                                Next
                            End If
                        End If

                        If concfg(StringTable.LookupString735()) Then


                            ' Same link rebuild as in SetMessage; the result is used only in the
                            ' mail body.
                            If Config.AppSettings.Contains(StringTable.LookupString648()) AndAlso Not Util.IsBlank(Config.AppSettings(StringTable.LookupString648()).Value) Then
                                Dim prefix As String = Config.AppSettings(StringTable.LookupString648()).Value
                                ChatterLink = StringTable.CachedString751() & String.Format(StringTable.CachedString752(), prefix, ChatterLink) & StringTable.CachedString753() & ti.Translate(StringTable.CachedString754(), eTranslation_Areas.CannedResponses) & StringTable.CachedString755()
                            Else
                                ChatterLink = StringTable.GetText002()
                            End If

                            Dim currentPos As String = Util.imgPathToB64(GlobalVars.ConfToken.MapPath(data.DataManager.GetValue(StringTable.CachedString756(), Nothing)))
                            Dim destAvatar As String = Util.imgPathToB64(GlobalVars.ConfToken.MapPath(ch.avatar))
                            Dim chatterLogo As String = Util.imgPathToB64(GlobalVars.ConfToken.MapPath(StringTable.CachedString757()))
                            Dim templ As String = CStr(data.DataManager.GetValue(StringTable.CachedString758(), Nothing))

                            templ = templ.Replace(StringTable.CachedString759(), currentPos).Replace(StringTable.CachedString760(), chatterLogo).Replace(StringTable.CachedString761(), ti.Translate(StringTable.CachedString762(), eTranslation_Areas.CannedResponses))
                            templ = templ.Replace(StringTable.CachedString763(), destAvatar).Replace(StringTable.CachedString764(), ch.author & ti.Translate(StringTable.CachedString765(), eTranslation_Areas.CannedResponses))
                            templ = templ.Replace(StringTable.CachedString766(), ChatterLink).Replace(StringTable.CachedString767(), ti.Translate(StringTable.CachedString768(), eTranslation_Areas.CannedResponses))

                            ' One mail per mention with a non-blank email; any send error is
                            ' swallowed for that address only.
                            For Each objMail As Object In objMentions
                                If Not Util.IsBlank(objMail(StringTable.CachedString769())) Then
                                    Try
                                        Mail.SendTemplateMail(CStr(objMail(StringTable.CachedString769())), msgAsuntoPrincipal, templ, StringTable.GetText002(), StringTable.GetText002())
                                    Catch ex As Exception

                                    End Try
                                End If
                            Next
                        End If
                    End If

                    ' Returned after the update, even if the reload found no row and ch is empty.
                    Return ch
                Else
                    ' Reached when Update returns False rather than throwing.
                    Throw New LocalizedException(StringTable.CachedString770(), LocalizedException.SeverityTypes.ERR, Nothing)
                End If
            Else
                Throw New LocalizedException(StringTable.CachedString771(), LocalizedException.SeverityTypes.WARNING, StringTable.GetText122())
            End If
        Catch ex As Exception
            Exceptions.LocalizedException.ThrowLocalizedException(ex, LocalizedException.SeverityTypes.ERR, Nothing)
        End Try
    End Function

#End Region

#Region "Delete Method"

    ''' <summary>
    ''' Deletes one message by key and then runs the same follow-up SQL as UpdateMessage. The Try
    ''' body never returns False: each failure path throws instead.
    ''' </summary>
    Public Shared Function DeleteMessage(MessageId As String, DestinationObjectName As String, DestinationObjectId As String) As Boolean
        Try
            Dim tblName As String = GlobalVars.ConfToken.ObjectsConfiguration(DestinationObjectName).TableName
            Dim concfg As New EntityObject(StringTable.LookupString712(), StringTable.GetText249() & DestinationObjectName & StringTable.GetText081(), GlobalVars.ConfToken)
            ' Loads the message by key with single quotes doubled, both for the rights check and
            ' for its current text.
            Dim data As New EntityObject(StringTable.LookupString714(), String.Format(StringTable.LookupString733(), Replace(MessageId.ToString, "'", "''")), GlobalVars.ConfToken)
            ' Only delete rights on the message are checked; the target record is not loaded here.
            If data.CanDelete Then
                ' The text is read before Delete because the row is gone afterwards.
                Dim currContent As String = CStr(data(StringTable.LookupString725()))

                If data.Delete(True, Nothing, Nothing) Then
                    ' Built exactly as in UpdateMessage, with the deleted message's text as {2}.
                    Dim sqlUpdare As String = String.Format(StringTable.CachedString772(), DestinationObjectName, tblName & StringTable.GetText287() & concfg(StringTable.LookupString713()).ToString & StringTable.CachedString773() & Replace(DestinationObjectId, "'", "''") & StringTable.GetText082(), Replace(currContent, "'", "''"))
                    data.DataManager.ExecuteSql(sqlUpdare)
                    Return True
                Else
                    ' Raised when Delete returns False.
                    Throw New LocalizedException(StringTable.CachedString774(), LocalizedException.SeverityTypes.ERR, Nothing)
                End If
            Else
                Throw New LocalizedException(StringTable.CachedString775(), LocalizedException.SeverityTypes.WARNING, StringTable.GetText122())
            End If
        Catch ex As Exception
            Exceptions.LocalizedException.ThrowLocalizedException(ex, LocalizedException.SeverityTypes.ERR, Nothing)
        End Try
    End Function

#End Region

#Region "Set config Methods"

    ''' <summary>
    ''' One entry a user can mention. Email stays Nothing unless the source row has an email value
    ''' matching the configured pattern.
    ''' </summary>
    Public Class MentionsResult
        Public Property id As String
        Public Property name As String
        Public Property avatar As String
        Public Property type As String
        Public Property email As String = Nothing
    End Class

    ''' <summary>
    ''' Pairs the mention list with a raw option string taken from the object's configuration.
    ''' </summary>
    Public Class MentionsConfig
        Public Property mentionsResult As List(Of MentionsResult)
        Public Property customOptions As String
    End Class

    ''' <summary>
    ''' Only reads data despite its name. It loads the object's chatter configuration, then up to
    ''' 5000 unfiltered rows from the entity and view named in two of its fields, and turns each row
    ''' into a MentionsResult.
    ''' </summary>
    Public Shared Function SetMentions(ObjectName As String) As MentionsConfig
        Try
            Dim conf As New MentionsConfig
            Dim listmention As New List(Of MentionsResult)
            ' Unlike the other methods, this one doubles single quotes in the object name.
            Dim ouObject As New EntityObject(StringTable.LookupString712(), StringTable.GetText249() & Replace(ObjectName, "'", "''") & StringTable.GetText081(), GlobalVars.ConfToken)
            ' Entity name and view name both come from the configuration row, so the source of
            ' mentionable people is set per object.
            Dim dt As DataTable = New EntityObject(ouObject(StringTable.CachedString776()).ToString, GlobalVars.ConfToken).GetDataView(ouObject(StringTable.CachedString777()).ToString, 0, 5000, StringTable.GetText002(), StringTable.GetText002(), StringTable.GetText002(), Nothing)
            For Each row As DataRow In dt.Rows
                Dim field As New MentionsResult
                field.id = row(StringTable.LookupString697()).ToString
                field.name = row(StringTable.CachedString778()).ToString
                ' Avatar is empty when the column is missing or holds the same placeholder
                ' GetMessages writes for ownerless rows. Any other value is turned into a URL with
                ' ResolveUrl.
                field.avatar = If(row.Table.Columns.Contains(StringTable.CachedString779()), If(row(StringTable.CachedString779()).ToString = StringTable.LookupString721(), StringTable.GetText002(), GlobalVars.ConfToken.ResolveUrl(row(StringTable.CachedString779()).ToString)), StringTable.GetText002())
                ' Every entry gets the same fixed type string.
                field.type = StringTable.CachedString780()
                ' Email is set only when the column exists and its text matches the configured
                ' pattern; otherwise it stays Nothing and the mail loops skip that person.
                If row.Table.Columns.Contains(StringTable.CachedString769()) AndAlso Regex.IsMatch(row(StringTable.CachedString769()).ToString, StringTable.CachedString781()) Then
                    field.email = CStr(row(StringTable.CachedString769()))
                End If
                listmention.Add(field)
            Next
            conf.mentionsResult = listmention
            ' Passed through as stored in the configuration, without parsing.
            conf.customOptions = ouObject(StringTable.CachedString782()).ToString
            Return conf
        Catch ex As Exception
            ' Any failure, including a missing configuration column, goes through
            ' ThrowLocalizedException with ERR severity.
            Exceptions.LocalizedException.ThrowLocalizedException(ex, LocalizedException.SeverityTypes.ERR, Nothing)
        End Try
    End Function

#End Region

End Class
