' SQL Server stand-in (stubs/SqlServer): SQL Server can't be had on these machines, so this small
' program speaks TDS on 127.0.0.1 and runs the libraries' T-SQL on SQLite. Not the real product.
' This file is the contract between the TDS side (Tds*.vb) and the T-SQL engine (Motor*.vb).
Imports System.Collections.Generic

''' <summary>A parameter or variable handed to the engine: name with its @, .NET value (DBNull.Value for NULL).</summary>
Public Class Parametro
    Public Nombre As String
    Public Valor As Object
    Public Sub New(nombre As String, valor As Object)
        Me.Nombre = nombre
        Me.Valor = valor
    End Sub
End Class

''' <summary>A column of a result set: .NET type (Integer, Long, Decimal, Double, String, Date, Boolean, Byte()) and,
''' for Decimal, its scale (-1 when unknown: the TDS side then uses the largest scale of its values).</summary>
Public Class Columna
    Public Nombre As String
    Public Tipo As Type
    Public Escala As Integer = -1
End Class

''' <summary>What one statement gives back: a result set (Columnas not Nothing) and/or a row count (-1 when none).</summary>
Public Class Resultado
    Public Columnas As List(Of Columna)
    Public Filas As New List(Of Object())
    Public FilasAfectadas As Integer = -1
End Class

''' <summary>A failing statement, sent to the client as an ERROR token (SqlException on its side).</summary>
Public Class ErrorSql
    Inherits Exception
    Public Numero As Integer
    Public Sub New(numero As Integer, mensaje As String)
        MyBase.New(mensaje)
        Me.Numero = numero
    End Sub
End Class
' The engine side provides (in Motor*.vb):
'   Public Class Motor            : Public Sub New(archivoBd As String, archivoEsquema As String)  ' opens/creates the SQLite file; on a new file runs the schema script
'   Public Class Sesion           : one per TDS connection
'       Public Sub New(motor As Motor)
'       Public Function EjecutarLote(sql As String, parametros As IList(Of Parametro)) As List(Of Resultado)   ' throws ErrorSql
'       Public Function EjecutarProcedimiento(nombre As String, parametros As IList(Of Parametro), ByRef retorno As Integer) As List(Of Resultado)
'       Public Sub Comenzar(nombre As String)     ' TM begin (isolation level ignored)
'       Public Sub Confirmar(nombre As String)    ' TM commit
'       Public Sub Deshacer(nombre As String)     ' TM rollback
'       Public Sub Reiniciar()                    ' connection reset: roll back an open transaction, drop variables/temp state
'       Public Sub Cerrar()                       ' connection closed: as Reiniciar, then release the SQLite connection
'       Public ReadOnly Property EnTransaccion As Boolean
