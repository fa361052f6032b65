' Holds the images of one Item in a Collection keyed by image name, plus a list of removed images
' awaiting deletion. Load fills it from a DataTable through Add while mIsLoaded is False, then
' clears the change flags; later Add calls also read the picture file. Save deletes queued rows,
' inserts images with ID 0 and updates changed ones, passing Conn and Tran to each statement.
' HasChanged reports the collection's own flag or any image's.
Imports System.Data.SqlClient

'************************************************************************************
'   Product:    Advanced Obsolescence Library
'   File:       ItemImages.cls
'   Purpose:    Implimentation for the Images collects to hold items
'
'   Created     11/07/08    
'************************************************************************************
<Serializable(), _
System.Runtime.InteropServices.ProgID("ItemImages_NET.ItemImages")> _
Public Class ItemImages
    Implements System.Collections.IEnumerable

    Const MODNAME As String = "ItemImages"

    ''' <summary>
    ''' Keyed by each image's Name, so items can be read by name or by 1-based position;
    ''' ItemImage.Name keeps the key in step when renaming.
    ''' </summary>
    Private colImages As Collection
    ''' <summary>
    ''' Images removed after they got a nonzero ID; Save issues a DELETE for each and then starts a
    ''' fresh collection.
    ''' </summary>
    Private colDelImages As Collection

    Private mParent As Item
    Private mHasChanged As Boolean
    ''' <summary>
    ''' False until a Load completes, so Add reads no picture files while loading or on a collection
    ''' that was never loaded.
    ''' </summary>
    Private mIsLoaded As Boolean

    Friend ReadOnly Property Items() As Collection
        Get
            Items = colImages
        End Get
    End Property

    Public Property Parent() As Item
        Get
            Parent = mParent
        End Get
        Set(ByVal Value As Item)
            mParent = Value
        End Set
    End Property

    Default Public ReadOnly Property Item(ByVal IndexKey As Object) As ItemImage
        Get
            Item = colImages.Item(IndexKey)
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Count = colImages.Count
        End Get
    End Property

    Friend Property DeletedItems() As Collection
        Get
            DeletedItems = colDelImages
        End Get
        Set(ByVal Value As Collection)
            colDelImages = Value
        End Set
    End Property

    Public Property HasChanged() As Boolean
        Get
            'PERF:  Faster succeeded if I just use the FOR NEXT loop on the collection
            Dim x As Integer
            Dim o As ItemImage

            If mHasChanged = True Then
                HasChanged = True
                Exit Property
            End If

            For x = 1 To Me.Count
                o = Me.Item(x)
                If o.HasChanged = True Then
                    HasChanged = True
                    Exit Property
                End If
            Next
        End Get
        Set(ByVal Value As Boolean)
            Dim lPos As Integer
            Dim o As ItemImage

            mHasChanged = Value

            For lPos = 1 To Me.Count
                o = Item(lPos)
                o.HasChanged = Value
            Next
        End Set
    End Property

    Public ReadOnly Property DefaultImage() As ItemImage
        Get
            Dim i As ItemImage

            ' Returns the first image in collection order flagged default, or Nothing when the
            ' collection is empty or none is flagged.
            For Each i In Me
                If i.IsDefault = True Then
                    Return i
                End If
            Next

            Return Nothing
        End Get
    End Property

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return colImages.GetEnumerator
    End Function

    Public Function Add(ByRef Name As String, ByRef Path As String) As ItemImage
        Dim o As ItemImage

        o = New ItemImage

        ' Parent must be set before Name, because the Name setter walks the parent's items.
        o.Parent = Me
        o.Name = Name
        o.Path = Path
        If mIsLoaded = True Then
            ' Image.FromFile throws when the file cannot be read, so a bad path stops Add before
            ' the image is stored.
            o.Pic = System.Drawing.Image.FromFile(Path)
        End If

        ' The first image becomes the default; it is not in colImages yet, so DefaultImage finds
        ' nothing to clear.
        If colImages.Count < 1 Then
            o.IsDefault = True
        End If

        On Error Resume Next

        ' A duplicate name makes Collection.Add fail; the error is caught and reported as
        ' RaiseError 530, and the image is not added.
        colImages.Add(o, o.Name)

        If Err.Number Then
            On Error GoTo 0
Error_Handler:
            RaiseError(530, MODNAME & ":Add", "")
            Exit Function
        End If
        On Error GoTo 0

        mHasChanged = True

        Add = o
    End Function

    Friend Sub AddItemImage(ByRef II As ItemImage, Optional ByRef Before As Short = 0)
        'this is very much like Add() above except the unloading
        '  process actually puts it back here with the updated key

        On Error Resume Next
        ' Before is a 1-based position; 0 or a value above Count appends the image at the end.
        If Before > 0 And Before <= Count Then
            colImages.Add(II, II.Name, Before)
        Else
            colImages.Add(II, II.Name)
        End If

        If Err.Number Then
            On Error GoTo 0
Error_Handler:
            RaiseError(530, MODNAME & ":Add", "")
            Exit Sub
        End If
        On Error GoTo 0
    End Sub

    Public Sub Remove(ByRef IndexKey As Object)
        Dim o As ItemImage

        o = colImages.Item(IndexKey)
        ' Only images with a nonzero ID are queued for deletion; unsaved ones are simply dropped.
        If o.ID Then colDelImages.Add(o)

        colImages.Remove(IndexKey)

        mHasChanged = True
    End Sub

    Private Sub Class_Initialize_Renamed()
        colImages = New Collection
        colDelImages = New Collection
    End Sub

    Public Sub New()
        Class_Initialize_Renamed()
    End Sub

    Private Sub Class_Terminate_Renamed()
        colImages = Nothing
        colDelImages = Nothing
    End Sub

    Public Function Load(ByRef objItem As Item, ByRef dsTable As DataTable) As Boolean
        Dim lPos As Integer
        Dim o As ItemImage

        mIsLoaded = False
        Me.mParent = objItem

        For lPos = 0 To dsTable.Rows.Count - 1
            ' Each row passes through Add, so the first row is made default and a later row
            ' flagged IsDefault then takes the flag over; only true values are applied because the
            ' setter refuses False.
            With Me.Add(dsTable.Rows(lPos).Item("PicName"), dsTable.Rows(lPos).Item("PicPath"))
                If CBool(dsTable.Rows(lPos).Item("IsDefault")) Then .IsDefault = dsTable.Rows(lPos).Item("IsDefault")
                .ExistsInDatabase = dsTable.Rows(lPos).Item("InDB")
                .ID = dsTable.Rows(lPos).Item("IdentID")
            End With
        Next lPos

        Me.HasChanged = False
        Load = True
        mIsLoaded = True
    End Function

    Public Function Save(Optional ByVal Conn As SqlConnection = Nothing, Optional ByVal Tran As SqlTransaction = Nothing) As Boolean
        ' Removed images are deleted from tblItemImages, new ones (ID 0, as Add and Item.CopyFrom leave
        ' them) inserted and changed ones rewritten.
        Dim db As New SQLHelper(Conn Is Nothing)
        ' The Finally closes the helper's connection only when no Conn was passed, matching the
        ' flag handed to SQLHelper.
        Try
            For Each o As ItemImage In colDelImages
                db.ExecNonQuery("DELETE FROM tblItemImages WHERE ItemImageID = @ID", Conn, Tran, {New SqlParameter("@ID", o.ID)})
            Next
            For Each o As ItemImage In colImages
                Dim params As SqlParameter() = {New SqlParameter("@ItemID", mParent.ID), New SqlParameter("@Name", o.Name), _
                    New SqlParameter("@Path", o.Path), New SqlParameter("@IsDefault", o.IsDefault), New SqlParameter("@ID", o.ID)}
                If o.ID = 0 Then
                    ' SELECT @@IDENTITY returns the new key, stored in ID so the next Save updates
                    ' this row instead of inserting it again.
                    o.ID = CInt(db.ExecScalar("INSERT INTO tblItemImages (ItemID, PicName, PicPath, IsDefault) VALUES (@ItemID, @Name, @Path, @IsDefault); SELECT @@IDENTITY", Conn, Tran, params))
                    o.ExistsInDatabase = True
                ElseIf o.HasChanged Then
                    db.ExecNonQuery("UPDATE tblItemImages SET PicName = @Name, PicPath = @Path, IsDefault = @IsDefault WHERE ItemImageID = @ID", Conn, Tran, params)
                End If
            Next
            ' Reached only when every statement succeeded; an exception skips these lines and
            ' keeps the deletion list and change flags.
            colDelImages = New Collection
            HasChanged = False
            Return True
        Finally
            If Conn Is Nothing Then db.CloseConnection()
        End Try
    End Function
End Class
