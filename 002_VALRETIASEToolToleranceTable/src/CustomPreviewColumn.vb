' Lookless WPF control for one column of the table preview. It exposes two sample value lists, two
' header texts, a left grid line visibility and a row height as dependency properties, and it
' takes its look from a default style keyed to this type. Each property apart from RowHeight is
' registered with AffectsParentMeasure and AffectsRender, so a new value makes WPF measure the
' parent panel again and render the column again. The CLR properties only wrap GetValue and
' SetValue, so bindings, styles and code all act on the same stored values.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports System.ComponentModel

''' <summary>
''' Spezielles Steuerelement für die Vorschau in Abhängigkeit von dem definierten Vorgaben
''' </summary>
''' <remarks>Eigenes benutzerdefiniertes Steuerelement für die Darstellung einer Vorschau
''' die sich automatisch rendert und aktualisiert AffectsParentMeasure|AffectsRender starten das Rendern
''' DefaultStyleKey muss wenn ein benutzerderfinierttes Element in einer DLL gebaut wird zugewiesen werden, um den "richtigen allgemeinen style" nutzen zu können (entspricht einsortierung größter , kleinster Würfel)
''' </remarks>
Public Class CustomPreviewColumn
    Inherits Control

#Region "Dependency Properties"

    ''' <summary>
    ''' Only assigning a different list instance counts as a change and triggers the new layout.
    ''' Adding items to the same List(Of String) raises no change notification.
    ''' </summary>
    Public Shared ReadOnly SampleDataProperty As DependencyProperty =
        DependencyProperty.Register("SampleData", GetType(List(Of String)), GetType(CustomPreviewColumn),
            New FrameworkPropertyMetadata(Nothing,
            FrameworkPropertyMetadataOptions.AffectsParentMeasure Or FrameworkPropertyMetadataOptions.AffectsRender))

    ''' <summary>
    ''' Second sample list, with the same metadata as SampleData. Its default is Nothing, so a
    ''' template that reads it has to cope with an unset list.
    ''' </summary>
    Public Shared ReadOnly SampleData2Property As DependencyProperty =
        DependencyProperty.Register("SampleData2", GetType(List(Of String)), GetType(CustomPreviewColumn),
            New FrameworkPropertyMetadata(Nothing,
            FrameworkPropertyMetadataOptions.AffectsParentMeasure Or FrameworkPropertyMetadataOptions.AffectsRender))

    ''' <summary>
    ''' Header above the first sample list. A change re-measures the parent, because a longer text
    ''' can widen the column.
    ''' </summary>
    Public Shared ReadOnly HeaderTextProperty As DependencyProperty =
            DependencyProperty.Register("HeaderText", GetType(String), GetType(CustomPreviewColumn),
            New FrameworkPropertyMetadata(Nothing,
            FrameworkPropertyMetadataOptions.AffectsParentMeasure Or FrameworkPropertyMetadataOptions.AffectsRender))

    Public Shared ReadOnly Header2TextProperty As DependencyProperty =
            DependencyProperty.Register("Header2Text", GetType(String), GetType(CustomPreviewColumn),
            New FrameworkPropertyMetadata(Nothing,
            FrameworkPropertyMetadataOptions.AffectsParentMeasure Or FrameworkPropertyMetadataOptions.AffectsRender))

    ''' <summary>
    ''' Defaults to Collapsed, so the left grid line is hidden unless a caller or binding sets it.
    ''' </summary>
    Public Shared ReadOnly LeftGridLineVisibilityProperty As DependencyProperty =
        DependencyProperty.Register("LeftGridLineVisibility", GetType(Visibility), GetType(CustomPreviewColumn),
        New FrameworkPropertyMetadata(Visibility.Collapsed,
        FrameworkPropertyMetadataOptions.AffectsParentMeasure Or FrameworkPropertyMetadataOptions.AffectsRender))

    ''' <summary>
    ''' Registered without metadata, so its default is 0.0 and a new value does not by itself make
    ''' this control measure or render again.
    ''' </summary>
    Public Shared ReadOnly RowHeightProperty As DependencyProperty =
        DependencyProperty.Register("RowHeight", GetType(Double), GetType(CustomPreviewColumn))

#End Region

    ''' <summary>
    ''' Runs once, before the type is first used. Without the override, WPF would look up the plain
    ''' Control style, and the control would get no template and draw nothing.
    ''' </summary>
    Shared Sub New()
        ' This Is required because this (user-defined) control type exists in a separate DLL from the Generic.xaml file
        DefaultStyleKeyProperty.OverrideMetadata(GetType(CustomPreviewColumn), New FrameworkPropertyMetadata(GetType(CustomPreviewColumn)))
    End Sub

    ''' <summary>
    ''' Returns the list instance stored in the property system. Edits made through that reference
    ''' change what the template shows, but they raise no property change.
    ''' </summary>
    Public Property SampleData As List(Of String)
        Get
            Return CType(GetValue(SampleDataProperty), List(Of String))
        End Get
        Set(ByVal value As List(Of String))
            SetValue(SampleDataProperty, value)
        End Set
    End Property

    Public Property SampleData2 As List(Of String)
        Get
            Return CType(GetValue(SampleData2Property), List(Of String))
        End Get
        Set(ByVal value As List(Of String))
            SetValue(SampleData2Property, value)
        End Set
    End Property

    Public Property HeaderText As String
        Get
            Return CStr(GetValue(HeaderTextProperty))
        End Get
        Set(ByVal value As String)
            SetValue(HeaderTextProperty, value)
        End Set
    End Property

    Public Property Header2Text As String
        Get
            Return CStr(GetValue(Header2TextProperty))
        End Get
        Set(ByVal value As String)
            SetValue(Header2TextProperty, value)
        End Set
    End Property

    Public Property LeftGridLineVisibility As Visibility
        Get
            Return CType(GetValue(LeftGridLineVisibilityProperty), Visibility)
        End Get
        Set(ByVal value As Visibility)
            SetValue(LeftGridLineVisibilityProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The getter unboxes with CType, which works because the property was registered as Double and
    ''' so never holds Nothing.
    ''' </summary>
    Public Property RowHeight As Double
        Get
            Return CType(GetValue(RowHeightProperty), Double)
        End Get
        Set(ByVal value As Double)
            SetValue(RowHeightProperty, value)
        End Set
    End Property

End Class
