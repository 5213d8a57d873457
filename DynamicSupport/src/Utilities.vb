' Helpers for building menus from types. BuildSubMenu puts child items under a parent item.
' GetCustomTypeAttribute finds an attribute on a type by its full name. CreateInstance builds an
' object through Activator. The attribute classes mark types to include in or leave out of menus,
' or carry a caption or base-menu name. MenuItemWithType records which type an item stands for.
Option Explicit On 

Imports System.Reflection
Imports System.Windows.Forms

Public Class Utility

    Public Shared Function BuildSubMenu(ByVal text As String, ByVal ParamArray items() As MenuItem) As MenuItem
        Dim i As Integer
        'microsoft bug. all menu items become indexed. this corrects it.
        For i = 0 To items.GetUpperBound(0)
            ' Each Index becomes the item's array position, so menu order follows argument order;
            ' with no items, GetUpperBound is -1 and the loop is skipped.
            items(i).Index = i
        Next
        Return New MenuItem(text, items)
    End Function

    Public Shared Function GetCustomTypeAttribute(ByVal type As Type, ByVal attributeName As String) As Object
        ' The name must include the namespace; if nothing matches, the function reaches its end
        ' without Return and yields Nothing.
        For Each attr As System.Attribute In type.GetCustomAttributes(True)
            If attr.GetType.FullName = attributeName Then
                Return attr
            End If
        Next
    End Function

    Public Shared Function CreateInstance(ByVal type As Type, ByVal ParamArray params() As Object) As Object
        ' Activator picks the constructor whose parameters fit params and throws if none fits.
        Return Activator.CreateInstance(type, params)
    End Function

End Class

Public Class ExcludeFromMenusAttribute
	Inherits System.Attribute
End Class
Public Class IncludeInMenuAttribute
	Inherits System.Attribute
End Class
Public Class MenuCaptionAttribute
    Inherits System.Attribute
    Private mCaption As String
    Public Sub New(ByVal caption As String)
        mCaption = caption
    End Sub
    ReadOnly Property Caption() As String
        Get
            Return mCaption
        End Get
    End Property
End Class

Public Class BaseMenuAttribute
Inherits System.Attribute
    Private mBaseMenu As String
    Public Sub New(ByVal baseMenu As String)
        mBaseMenu = baseMenu
    End Sub
    ReadOnly Property BaseMenu() As String
        Get
            Return mBaseMenu
        End Get
    End Property
End Class

Public Class MenuItemWithType
    Inherits MenuItem
    Private mType As Type
    ''' <summary>
    ''' Friend limits creation to this assembly.
    ''' </summary>
    Friend Sub New(ByVal text As String, ByVal onClick As EventHandler, ByVal type As Type)
        MyBase.New(text, onClick)
        mType = type
    End Sub
    Friend ReadOnly Property ShowType() As Type
        Get
            Return mType
        End Get
    End Property


End Class
