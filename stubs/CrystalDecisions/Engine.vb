' Crystal Reports stand-in (stubs/CrystalDecisions): a stand-in for the Crystal Reports runtime, not the
' real product. A report here is only its list of sections, read from a plain-text placeholder layout
' embedded in the report class's assembly; nothing is rendered, printed or exported.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Reflection
Imports System.Text

Namespace Global.CrystalDecisions.CrystalReports.Engine

    ''' <summary>A report: a component (so a container can give it a Site) whose definition is read on first use.</summary>
    Public MustInherit Class ReportDocument
        Inherits Component

        Private _definicion As ReportDefinition

        ''' <summary>The report's layout, read once on first access; throws when the layout cannot be found.</summary>
        Public ReadOnly Property ReportDefinition As ReportDefinition
            Get
                If _definicion Is Nothing Then _definicion = CargarDefinicion()
                Return _definicion
            End Get
        End Property

        Friend MustOverride Function CargarDefinicion() As ReportDefinition
    End Class

    ''' <summary>
    ''' A typed report whose layout is embedded in its own assembly under FullResourceName. The three
    ''' properties are meant to be overridden by the typed class; here they just keep what is assigned.
    ''' </summary>
    Public Class ReportClass
        Inherits ReportDocument

        Public Overridable Property ResourceName As String = ""
        Public Overridable Property NewGenerator As Boolean
        Public Overridable Property FullResourceName As String = ""

        Friend Overrides Function CargarDefinicion() As ReportDefinition
            Dim ensamblado As Assembly = Me.GetType().Assembly
            Dim nombre As String = Me.FullResourceName
            Dim flujo As Stream = If(String.IsNullOrEmpty(nombre), Nothing, ensamblado.GetManifestResourceStream(nombre))
            If flujo Is Nothing Then
                Throw New InvalidOperationException(String.Format(
                    "The layout of report {0} cannot be loaded: the embedded resource '{1}' is missing from assembly {2}.",
                    Me.GetType().FullName, nombre, ensamblado.GetName().Name))
            End If
            Using flujo
                Return ReportDefinition.Leer(flujo)
            End Using
        End Function
    End Class

    ''' <summary>
    ''' A report layout, reduced to its sections in layout order. The placeholder format: UTF-8 text, one
    ''' section name per line; blank lines and lines starting with # are skipped.
    ''' </summary>
    Public NotInheritable Class ReportDefinition
        Private ReadOnly _secciones As ReadOnlyCollection(Of Section)

        Private Sub New(secciones As IList(Of Section))
            _secciones = New ReadOnlyCollection(Of Section)(secciones)
        End Sub

        ''' <summary>The sections by position (0-based); an index past the end throws ArgumentOutOfRangeException.</summary>
        Public ReadOnly Property Sections As ReadOnlyCollection(Of Section)
            Get
                Return _secciones
            End Get
        End Property

        Friend Shared Function Leer(flujo As Stream) As ReportDefinition
            Dim secciones As New List(Of Section)
            Using lector As New StreamReader(flujo, Encoding.UTF8)
                Dim linea As String = lector.ReadLine()
                While linea IsNot Nothing
                    linea = linea.Trim()
                    If linea.Length > 0 AndAlso Not linea.StartsWith("#", StringComparison.Ordinal) Then
                        secciones.Add(New Section(linea))
                    End If
                    linea = lector.ReadLine()
                End While
            End Using
            Return New ReportDefinition(secciones)
        End Function
    End Class

    ''' <summary>A section of a report layout, known by its name.</summary>
    Public NotInheritable Class Section
        Friend Sub New(nombre As String)
            Me.Name = nombre
        End Sub

        Public ReadOnly Property Name As String
    End Class

End Namespace
