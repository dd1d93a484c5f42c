' Describes how an entity property maps to a table column and to an NFe tag. GetFields turns an
' object into the list of column names and values that the data layer works with, and property
' attributes decide which properties take part.
#Region "Imports"

#End Region

Namespace NFeLib.AcessoDados
Public Class Field
    Inherits Attribute

#Region "Properties"

    Public Property FieldName As String
    Public Property IsPrimaryKey As Boolean
    Public Property FieldNFe As String
    Public Property NotFieldTable As Boolean
    Private m_FieldValue As Object

    Public Property FieldValue As Object
        Get
            Return m_FieldValue
        End Get
        Set(value As Object)
            m_FieldValue = value
        End Set
    End Property

#End Region

#Region "Constructor"

    Public Sub New()
        FieldName = String.Empty
        IsPrimaryKey = False
        FieldNFe = String.Empty
        NotFieldTable = False
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Retorna todos os campos de uma classe
    ''' </summary>
    ''' <typeparam name="T"></typeparam>
    ''' <param name="objectType"></param>
    ''' <returns></returns>
    Public Shared Function GetFields(Of T)(objectType As T) As List(Of Field)
        Dim fields = New List(Of Field)
        Dim properties = objectType.GetType().GetProperties().ToList()
        For Each item In properties
            Dim propType = item.PropertyType 'Pega o tipo da propriedade
            Dim fieldAttr As Field = Nothing
            Dim fieldData = item.GetCustomAttributes(True).ToList()
            ' Only an attribute whose exact type is Field counts; subclasses of Field are ignored.
            fieldAttr = CType(fieldData.FirstOrDefault(Function(l) l.GetType() Is GetType(Field)), Field)
            Dim value As Object = item.GetValue(objectType, Nothing).ConvertToNull(propType)

            If propType Is GetType(String) Then
                ' Single quotes in string values become backticks before the value is stored in
                ' the field.
                value = value.ToString().Replace("'", "`")
            End If
            If fieldAttr IsNot Nothing Then
                ' Properties marked NotFieldTable are left out, and an empty FieldName falls back
                ' to the property name.
                If Not fieldAttr.NotFieldTable Then
                    If fieldAttr.FieldName.Length = 0 Then
                        fieldAttr.FieldName = item.Name
                    End If
                    fieldAttr.FieldValue = value
                    fields.Add(fieldAttr)
                End If
            Else
                ' Properties without a Field attribute still take part, named after the property
                ' and not marked as primary key.
                fields.Add(New Field With {.FieldName = item.Name, .FieldValue = value})
            End If
        Next
        Return fields
    End Function

#End Region
End Class
End Namespace
