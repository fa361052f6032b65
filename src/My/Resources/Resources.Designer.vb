Option Strict On
Option Explicit On


Namespace My.Resources

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        '<summary>
        '  Returns the cached ResourceManager instance used by this class.
        '</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("PriteNex.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '<summary>
        '  Overrides the current thread's CurrentUICulture property for all
        '  resource lookups using this strongly typed resource class.
        '</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        '<summary>
        '  Looks up a localized string similar to Object not in database for update.
        '</summary>
        Friend ReadOnly Property str512() As String
            Get
                Return ResourceManager.GetString("str512", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to Company object returned by Sage MAS 500 is Nothing.
        '</summary>
        Friend ReadOnly Property str513() As String
            Get
                Return ResourceManager.GetString("str513", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to Deleting rows not allowed when using a cursor that was opened as Updatable, Dynamic.
        '</summary>
        Friend ReadOnly Property str514() As String
            Get
                Return ResourceManager.GetString("str514", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to Creating rows not allowed when using a cursor that was opened as Updatable, Dynamic.
        '</summary>
        Friend ReadOnly Property str516() As String
            Get
                Return ResourceManager.GetString("str516", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to Record identifier must be specified.
        '</summary>
        Friend ReadOnly Property str517() As String
            Get
                Return ResourceManager.GetString("str517", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to Record is already in use and locked from updating.
        '</summary>
        Friend ReadOnly Property str518() As String
            Get
                Return ResourceManager.GetString("str518", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to Object does not exist in Company to be updated.
        '</summary>
        Friend ReadOnly Property str519() As String
            Get
                Return ResourceManager.GetString("str519", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to Invalid Parameter: {0}.
        '</summary>
        Friend ReadOnly Property str520() As String
            Get
                Return ResourceManager.GetString("str520", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to Invalid value in the control: {0}.
        '</summary>
        Friend ReadOnly Property str521() As String
            Get
                Return ResourceManager.GetString("str521", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to Modification to readonly property is not allowed: {0}.
        '</summary>
        Friend ReadOnly Property str522() As String
            Get
                Return ResourceManager.GetString("str522", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to Modification to property is not allowed because readonly property was saved: {0}.
        '</summary>
        Friend ReadOnly Property str523() As String
            Get
                Return ResourceManager.GetString("str523", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to The program has called Save and there is not active record being edited.
        '</summary>
        Friend ReadOnly Property str524() As String
            Get
                Return ResourceManager.GetString("str524", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to This action does not apply in a record that doesn&apos;t allow add or update operations..
        '</summary>
        Friend ReadOnly Property str525() As String
            Get
                Return ResourceManager.GetString("str525", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to This program has attempted to edit or save a record that is currently being edited or saved in another record instance.
        '</summary>
        Friend ReadOnly Property str526() As String
            Get
                Return ResourceManager.GetString("str526", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to Deleting rows not allowed when using a cursor that was opened as Updatable, Dynamic.
        '</summary>
        Friend ReadOnly Property str527() As String
            Get
                Return ResourceManager.GetString("str527", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to Cannot enum symbols in a MultiVal field in .net.
        '</summary>
        Friend ReadOnly Property str528() As String
            Get
                Return ResourceManager.GetString("str528", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to Field type is not supported in multi-value collections for .net.
        '</summary>
        Friend ReadOnly Property str529() As String
            Get
                Return ResourceManager.GetString("str529", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to This operation is not supported in this version of Sage MAS 500 Automation Objects.
        '</summary>
        Friend ReadOnly Property str530() As String
            Get
                Return ResourceManager.GetString("str530", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to The header and detail lists must have a related object..
        '</summary>
        Friend ReadOnly Property str531() As String
            Get
                Return ResourceManager.GetString("str531", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to The Line Number cannot be changed..
        '</summary>
        Friend ReadOnly Property str532() As String
            Get
                Return ResourceManager.GetString("str532", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to When a new line is added the IDDetail is ignored..
        '</summary>
        Friend ReadOnly Property str533() As String
            Get
                Return ResourceManager.GetString("str533", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to Error in generating sp code.
        '</summary>
        Friend ReadOnly Property str534() As String
            Get
                Return ResourceManager.GetString("str534", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to Error in Execution the Stored Procedure for: {0}.
        '</summary>
        Friend ReadOnly Property str535() As String
            Get
                Return ResourceManager.GetString("str535", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to Add/Update Error.
        '</summary>
        Friend ReadOnly Property str536() As String
            Get
                Return ResourceManager.GetString("str536", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to Negative criteria not implemented for this field.
        '</summary>
        Friend ReadOnly Property str537() As String
            Get
                Return ResourceManager.GetString("str537", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to SqlSession Authorization failed.
        '</summary>
        Friend ReadOnly Property str538() As String
            Get
                Return ResourceManager.GetString("str538", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to Error validating SqlSession credentials.
        '</summary>
        Friend ReadOnly Property str539() As String
            Get
                Return ResourceManager.GetString("str539", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to The program has failed to create a Sage MAS 500 Lease Transaction object.
        '</summary>
        Friend ReadOnly Property str540() As String
            Get
                Return ResourceManager.GetString("str540", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to Configuration Read Failed - {0}.
        '</summary>
        Friend ReadOnly Property str541() As String
            Get
                Return ResourceManager.GetString("str541", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to Connect Failed.
        '</summary>
        Friend ReadOnly Property str542() As String
            Get
                Return ResourceManager.GetString("str542", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to SqlSession object not defined.
        '</summary>
        Friend ReadOnly Property str543() As String
            Get
                Return ResourceManager.GetString("str543", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to Company object not defined.
        '</summary>
        Friend ReadOnly Property str544() As String
            Get
                Return ResourceManager.GetString("str544", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to Creating rows not allowed when using a cursor that was opened as Updatable, Dynamic.
        '</summary>
        Friend ReadOnly Property str545() As String
            Get
                Return ResourceManager.GetString("str545", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to Deleting rows not allowed when using a cursor that was opened as Updatable, Dynamic and in ReadOnly mode.
        '</summary>
        Friend ReadOnly Property str546() As String
            Get
                Return ResourceManager.GetString("str546", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to LineItems cannot be deleted from a cursor that is Updatable, Dynamic.
        '</summary>
        Friend ReadOnly Property str547() As String
            Get
                Return ResourceManager.GetString("str547", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to Operation is not supported for attempted field..
        '</summary>
        Friend ReadOnly Property str548() As String
            Get
                Return ResourceManager.GetString("str548", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to Attempt to set a required field to null.
        '</summary>
        Friend ReadOnly Property str549() As String
            Get
                Return ResourceManager.GetString("str549", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to OwnerType can only be set on XDOCREC_BATCH_OPERATION records.
        '</summary>
        Friend ReadOnly Property str550() As String
            Get
                Return ResourceManager.GetString("str550", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to This object is not associated with a company. Please configure an additional component of type AutoCompany and associate this resource with it.
        '</summary>
        Friend ReadOnly Property str551() As String
            Get
                Return ResourceManager.GetString("str551", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to When a new line is added the ItemID is ignored.
        '</summary>
        Friend ReadOnly Property str552() As String
            Get
                Return ResourceManager.GetString("str552", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to Object does not exist in Company to be deleted.
        '</summary>
        Friend ReadOnly Property str553() As String
            Get
                Return ResourceManager.GetString("str553", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to Attempt to set a required field to empty string.
        '</summary>
        Friend ReadOnly Property str554() As String
            Get
                Return ResourceManager.GetString("str554", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to The object is empty.
        '</summary>
        Friend ReadOnly Property str555() As String
            Get
                Return ResourceManager.GetString("str555", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to The object is still being initialized.
        '</summary>
        Friend ReadOnly Property str556() As String
            Get
                Return ResourceManager.GetString("str556", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to Can not load initblock object..
        '</summary>
        Friend ReadOnly Property str557() As String
            Get
                Return ResourceManager.GetString("str557", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to SysTables table is empty.
        '</summary>
        Friend ReadOnly Property str558() As String
            Get
                Return ResourceManager.GetString("str558", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to SysColumns table is empty.
        '</summary>
        Friend ReadOnly Property str559() As String
            Get
                Return ResourceManager.GetString("str559", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to Object not in database for delete.
        '</summary>
        Friend ReadOnly Property str560() As String
            Get
                Return ResourceManager.GetString("str560", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to The data for the control is invalid.
        '</summary>
        Friend ReadOnly Property str561() As String
            Get
                Return ResourceManager.GetString("str561", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to The value is outside the control&apos;s allowed range.
        '</summary>
        Friend ReadOnly Property str562() As String
            Get
                Return ResourceManager.GetString("str562", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to The value is not the proper size for this Object.
        '</summary>
        Friend ReadOnly Property str563() As String
            Get
                Return ResourceManager.GetString("str563", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to Invalid Function Parameter for this field.
        '</summary>
        Friend ReadOnly Property str564() As String
            Get
                Return ResourceManager.GetString("str564", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to Invalid Key field - field is not null.
        '</summary>
        Friend ReadOnly Property str565() As String
            Get
                Return ResourceManager.GetString("str565", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to Company must be the same company as previous line items.
        '</summary>
        Friend ReadOnly Property str566() As String
            Get
                Return ResourceManager.GetString("str566", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to Record has been changed by another program and has become locked again.
        '</summary>
        Friend ReadOnly Property str567() As String
            Get
                Return ResourceManager.GetString("str567", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to Invalid Key Name on column.
        '</summary>
        Friend ReadOnly Property str568() As String
            Get
                Return ResourceManager.GetString("str568", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to Invalid Key Segment Number.
        '</summary>
        Friend ReadOnly Property str569() As String
            Get
                Return ResourceManager.GetString("str569", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to Invalid Key segment number for field.
        '</summary>
        Friend ReadOnly Property str570() As String
            Get
                Return ResourceManager.GetString("str570", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to Invalid Relationship field.
        '</summary>
        Friend ReadOnly Property str571() As String
            Get
                Return ResourceManager.GetString("str571", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to Invalid Relationship or Key field.
        '</summary>
        Friend ReadOnly Property str572() As String
            Get
                Return ResourceManager.GetString("str572", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to A field needs to be flagged as a recordkey in the schema..
        '</summary>
        Friend ReadOnly Property str573() As String
            Get
                Return ResourceManager.GetString("str573", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to The value for this field was rounded to fit the decimal precision allowed.
        '</summary>
        Friend ReadOnly Property str574() As String
            Get
                Return ResourceManager.GetString("str574", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to The value for this field was truncated because the string was too long.
        '</summary>
        Friend ReadOnly Property str575() As String
            Get
                Return ResourceManager.GetString("str575", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to Attempt to set a value larger than allowed.
        '</summary>
        Friend ReadOnly Property str576() As String
            Get
                Return ResourceManager.GetString("str576", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to Attempt to set a value smaller than allowed.
        '</summary>
        Friend ReadOnly Property str577() As String
            Get
                Return ResourceManager.GetString("str577", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to Foreign keys are not supported in Object..
        '</summary>
        Friend ReadOnly Property str578() As String
            Get
                Return ResourceManager.GetString("str578", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to Cannot create class when Read and Write are both Locale.
        '</summary>
        Friend ReadOnly Property str579() As String
            Get
                Return ResourceManager.GetString("str579", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to Retrieve is already in progress.
        '</summary>
        Friend ReadOnly Property str580() As String
            Get
                Return ResourceManager.GetString("str580", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to Optimistic concurrency not support when multi-save is on.
        '</summary>
        Friend ReadOnly Property str581() As String
            Get
                Return ResourceManager.GetString("str581", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to Type mismatch on operator.
        '</summary>
        Friend ReadOnly Property str582() As String
            Get
                Return ResourceManager.GetString("str582", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to Attempt to do an local add when locale is multi-save enabled.
        '</summary>
        Friend ReadOnly Property str583() As String
            Get
                Return ResourceManager.GetString("str583", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to Cannot generic cast between type {0} and string.
        '</summary>
        Friend ReadOnly Property str584() As String
            Get
                Return ResourceManager.GetString("str584", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to Create Error.
        '</summary>
        Friend ReadOnly Property str585() As String
            Get
                Return ResourceManager.GetString("str585", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to Read Error.
        '</summary>
        Friend ReadOnly Property str586() As String
            Get
                Return ResourceManager.GetString("str586", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to Delete Error.
        '</summary>
        Friend ReadOnly Property str587() As String
            Get
                Return ResourceManager.GetString("str587", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to Invalid field set on Object. Only subRecordID1 is allowed.
        '</summary>
        Friend ReadOnly Property str588() As String
            Get
                Return ResourceManager.GetString("str588", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to Attachments are not supported in .NET.
        '</summary>
        Friend ReadOnly Property str589() As String
            Get
                Return ResourceManager.GetString("str589", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to Fetch already active on this field.
        '</summary>
        Friend ReadOnly Property str590() As String
            Get
                Return ResourceManager.GetString("str590", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to Session being terminated.
        '</summary>
        Friend ReadOnly Property str591() As String
            Get
                Return ResourceManager.GetString("str591", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to Client AO passed a zero length string for a value.
        '</summary>
        Friend ReadOnly Property str592() As String
            Get
                Return ResourceManager.GetString("str592", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to Maximum number of duplicate sessions has been reached for current user. If you are seeing this message, report it to technical support..
        '</summary>
        Friend ReadOnly Property str593() As String
            Get
                Return ResourceManager.GetString("str593", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
