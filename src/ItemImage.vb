' Represents one picture of an item, with name, file path, image, database ID and flags, linked to
' its owning ItemImages. The Name setter keeps the parent's name-keyed collection in step by
' reinserting itself at its old position. The IsDefault setter clears the image the parent reports
' as default through the Friend SetDefault. Name and IsDefault changes set mHasChanged, which
' ItemImages.Save reads before rewriting a row. Parent must be assigned before either setter runs.
Imports System.Data.SqlClient

'************************************************************************************
'   Product:    Advanced Obsolescence Library
'   File:       ItemImage.cls
'   Purpose:    Implimentation for the Image objects
'
'   Created     11/07/08    
'************************************************************************************
<Serializable(), _
System.Runtime.InteropServices.ProgID("ItemImage_NET.ItemImage")> _
Public Class ItemImage
    Const MODNAME As String = "ItemImage"

    Private mID As Integer
    Private mName As String
    Private mImg As System.Drawing.Image
    Private mPath As String
    Private mParent As ItemImages
    Private mHasChanged As Boolean
    Private mExistsInDatabase As Boolean
    Private mIsDefault As Boolean
    Private mIsFromWeb As Boolean
    Private mIsDoc As Boolean

    Public Property IsDoc() As Boolean
        Get
            Return mIsDoc
        End Get
        Set(ByVal value As Boolean)
            mIsDoc = value
        End Set
    End Property

    Public Property IsFromWeb() As Boolean
        Get
            Return mIsFromWeb
        End Get
        Set(ByVal Value As Boolean)
            mIsFromWeb = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting True is the only accepted change; assigning False is refused through RaiseError 548,
    ''' so the default can move only by marking another image as default.
    ''' </summary>
    Public Property IsDefault() As Boolean
        Get
            Return mIsDefault
        End Get
        Set(ByVal value As Boolean)
            If mIsDefault = value Then Exit Property
            If value = False Then
                RaiseError(548, MODNAME & ":IsDefault", "An image cannot be set to not default. Pick another image to be default.")
                Exit Property
            Else
                mIsDefault = True

                'we just made it default, no longer default will have to go
                If Not Parent.DefaultImage Is Nothing Then
                    ' SetDefault is used because the property itself refuses False; it clears the
                    ' flag without touching that image's mHasChanged.
                    Parent.DefaultImage.SetDefault(False)
                End If

                mHasChanged = True
            End If
        End Set
    End Property

    Public Property ExistsInDatabase() As Boolean
        Get
            ExistsInDatabase = mExistsInDatabase
        End Get
        Set(ByVal Value As Boolean)
            mExistsInDatabase = Value
        End Set
    End Property

    Public Property Path() As String
        Get
            Path = mPath
        End Get
        Set(ByVal Value As String)
            ' When CheckFieldLen rejects the value against the 4000 limit, the setter leaves and
            ' keeps the old path.
            If CheckFieldLen("Path", Value, 4000, MODNAME) = False Then Exit Property

            mPath = ChangeVal(True, mPath, Value, mHasChanged, False, "")
        End Set
    End Property

    Public Property Parent() As ItemImages
        Get
            Parent = mParent
        End Get
        Set(ByVal Value As ItemImages)
            mParent = Value
        End Set
    End Property

    Public Property ID() As Integer
        Get
            ID = mID
        End Get
        Set(ByVal Value As Integer)
            mID = Value
        End Set
    End Property

    Public Property Name() As String
        Get
            Name = mName
        End Get
        Set(ByVal Value As String)
            Dim lPos As Short
            Dim x As Short
            Dim o As ItemImage

            If mName = Value Then Exit Property
            If CheckFieldLen("Name", Value, 250, MODNAME) = False Then Exit Property

            ' Finds this image's 1-based position in the parent by reference; during
            ' ItemImages.Add the image is not in the collection yet, so the position stays 0 and
            ' only the name changes.
            For x = 1 To Parent.Count
                If Parent.Item(x) Is Me Then
                    lPos = x
                    Exit For
                End If
            Next

            ' The collection is keyed by name, so the old key is removed and the image is
            ' reinserted at its old place: renaming the 2nd of 3 images leaves 2 entries and
            ' inserts before position 2; renaming the 3rd gives Before 3, above Count 2, so
            ' AddItemImage appends it.
            If lPos > 0 Then
                'YACK, our key changed so we have to remove then add the value
                Parent.Items.Remove(mName)
                mName = Value
                Parent.AddItemImage(Me, x)
                mHasChanged = True
            Else
                mName = Value
                mHasChanged = True
            End If
        End Set
    End Property

    Public Property Pic() As System.Drawing.Image
        Get
            Pic = mImg
        End Get
        Set(ByVal Value As System.Drawing.Image)
            ' Replacing the picture does not set mHasChanged.
            If mImg Is Value Then Exit Property
            mImg = Value
        End Set
    End Property

    Public Property HasChanged() As Boolean
        Get
            HasChanged = mHasChanged
        End Get
        Set(ByVal Value As Boolean)
            mHasChanged = Value
        End Set
    End Property

    Friend Sub SetDefault(ByRef val_Renamed As Boolean)
        mIsDefault = val_Renamed
    End Sub
End Class
