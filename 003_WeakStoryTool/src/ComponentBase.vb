' Defines the project's component base and four named collections built on the framework's generic
' component dictionary. Each collection passes its parent and a title to the base constructor and
' sets a name prefix. Its GetNew override builds a component named by GetValidName, except the
' level collection, which returns Nothing.
Option Explicit On
Option Strict On

Public MustInherit Class ComponentBase
    Inherits MainClassLibrary.ApplicationFramework.ComponentBase

    Public Sub New()
        ' Each derived component starts with this enabled; a subclass that wants it off must clear
        ' it after MyBase.New runs.
        UpdateStatusOnChange = True
    End Sub
End Class

Public Class LevelDictionary
    Inherits MainClassLibrary.ApplicationFramework.ComponentDictionary(Of LevelBase, DocumentForm)
    Public Overrides Function GetNew() As MainClassLibrary.ApplicationFramework.IComponent
        ' With Nothing returned, this collection offers no generic way to create a level.
        Return Nothing
    End Function

    Public Sub New(parent As DocumentForm)
        MyBase.New(parent, "Levels")
        lNamePrefix = "Level "
    End Sub
End Class

Public Class ShearwallDictionary
    Inherits MainClassLibrary.ApplicationFramework.ComponentDictionary(Of eShearwall, LevelBase)
    Public Overrides Function GetNew() As MainClassLibrary.ApplicationFramework.IComponent
        ' The level is made active first, so the CurrentEntityList read below belongs to this
        ' level.
        If Not Parent.IsActive Then
            Parent.Building.ActiveLevel = Parent
        End If
        Dim lShearwall As New eShearwall(Parent.Building.CadPanel.CurrentEntityList)
        lShearwall.Name = Parent.Shearwalls.GetValidName
        Return lShearwall
    End Function
    Public Sub New(ByVal parent As LevelBase)
        MyBase.New(parent, "Shearwalls")
        lNamePrefix = "SW"
    End Sub
End Class

Public Class SheathingAssemblyDictionary
    Inherits MainClassLibrary.ApplicationFramework.ComponentDictionary(Of SheathingAssembly, DocumentForm)

    Public Overrides Function GetNew() As MainClassLibrary.ApplicationFramework.IComponent
        Dim lAssembly As New SheathingAssembly(Me.Parent)
        lAssembly.Name = GetValidName
        ' Hues are assigned from Count before the new assembly is added and wrap every 12: with 11
        ' already present, (11 + 1) Mod 12 gives 0.
        lAssembly.ColorScheme = CType((Count + 1) Mod 12, MainClassLibrary.HueEnum)
        Return lAssembly
    End Function
    Public Sub New(ByVal parent As DocumentForm)
        MyBase.New(parent, "Sheathing Assemblies")
        lNamePrefix = "A"
    End Sub

End Class

Public Class SheathingLayerDictionary
    Inherits MainClassLibrary.ApplicationFramework.ComponentDictionary(Of SheathingLayer, DocumentForm)

    Public Overrides Function GetNew() As MainClassLibrary.ApplicationFramework.IComponent
        Dim lSheathingLayer As New SheathingLayer()
        lSheathingLayer.Name = GetValidName
        Return lSheathingLayer
    End Function

    Public Sub New(ByVal parent As DocumentForm)
        MyBase.New(parent, "Sheathing Layers")
        lNamePrefix = "LA"
    End Sub

End Class
