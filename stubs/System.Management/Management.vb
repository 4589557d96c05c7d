' Stand-in for WMI (System.Management) under Mono: only what SolreTra.exe calls.
' "Select * from <Class>" is answered from the file <Class>.txt in the folder named by
' WMI_REPOSITORY: one instance a line, Name=Value pairs separated by tabs.
Imports System.Collections.Generic

Namespace System.Management

    Public Class ManagementException
        Inherits SystemException
    End Class

    Public Class ManagementBaseObject
        Private ReadOnly Propriedades As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Friend Sub New(Linha As String)
            For Each Par In Linha.Split(ControlChars.Tab)
                Dim Igual = Par.IndexOf("="c)
                ' Every value is kept as the string after "=", whereas WMI gives typed values,
                ' such as UInt32 for numeric properties.
                If Igual > 0 Then Propriedades(Par.Substring(0, Igual)) = Par.Substring(Igual + 1)
            Next
        End Sub

        Default Public ReadOnly Property Item(propertyName As String) As Object
            Get
                If Not Propriedades.ContainsKey(propertyName) Then Throw New ManagementException()
                Return Propriedades(propertyName)
            End Get
        End Property
    End Class

    Public Class ManagementObject
        Inherits ManagementBaseObject

        Friend Sub New(Linha As String)
            MyBase.New(Linha)
        End Sub
    End Class

    Public Class ManagementObjectCollection
        Private ReadOnly Objetos As New List(Of ManagementObject)

        Friend Sub New(Linhas As IEnumerable(Of String))
            For Each Linha In Linhas
                If Linha.Trim() <> "" Then Objetos.Add(New ManagementObject(Linha))
            Next
        End Sub

        Public Function GetEnumerator() As ManagementObjectEnumerator
            Return New ManagementObjectEnumerator(Objetos.GetEnumerator())
        End Function

        Public Class ManagementObjectEnumerator
            Implements IDisposable

            Private Enumerador As List(Of ManagementObject).Enumerator

            Friend Sub New(Enumerador As List(Of ManagementObject).Enumerator)
                Me.Enumerador = Enumerador
            End Sub

            Public ReadOnly Property Current As ManagementBaseObject
                Get
                    Return Enumerador.Current
                End Get
            End Property

            Public Function MoveNext() As Boolean
                Return Enumerador.MoveNext()
            End Function

            Public Sub Dispose() Implements IDisposable.Dispose
            End Sub
        End Class
    End Class

    Public Class ManagementObjectSearcher
        Inherits ComponentModel.Component

        Private ReadOnly Consulta As String

        Public Sub New(queryString As String)
            Consulta = queryString
        End Sub

        Public Function [Get]() As ManagementObjectCollection
            ' Only the text after the last " from " is taken, so a WHERE clause is not applied as
            ' in WMI but becomes part of the file name.
            Dim Classe = Consulta.Substring(Consulta.ToLower().LastIndexOf(" from ") + 6).Trim()
            Dim Arquivo = IO.Path.Combine(If(Environment.GetEnvironmentVariable("WMI_REPOSITORY"), ""), Classe & ".txt")
            Return New ManagementObjectCollection(If(IO.File.Exists(Arquivo), IO.File.ReadAllLines(Arquivo), New String() {}))
        End Function
    End Class
End Namespace
