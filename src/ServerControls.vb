Imports System.Web.UI.WebControls
Imports WELMERIA.Web.Structures.WELMERIAStructures

Namespace Global.WELMERIA.Web.ServerControls
    ''' <summary>
    ''' Only adds properties to the standard TextBox and changes none of its behaviour. They are
    ''' plain auto-properties, not kept in ViewState, so a value assigned in code is gone on the
    ''' next request, while a value set in markup is applied again each time the page is built.
    ''' Every string defaults to empty, the comparison symbol to "=" and PrimaryKeyColumn to False.
    ''' </summary>
    Public Class SHARCTextBox
        Inherits TextBox
        Public Property FieldName As String = ""
        Public Property TableName As String = ""
        ''' <summary>
        ''' An unset DataType is sdtString, the enum's zero member; sdtDecimal, sdtLong and
        ''' sdtInteger are one value, so a control cannot tell them apart.
        ''' </summary>
        Public Property DataType As shDataType
        Public Property OperationGroup As String = ""
        Public Property QueryComparisionSymbol As String = "="
        Public Property PrimaryKeyColumn As Boolean
        Public Property filterGroupName As String = ""
        Public Property AssociatedLabel As String = ""
        Public Property FKTableName As String = ""
        Public Property FKIdFieldName As String = ""
        Public Property FKDescriptionFieldName As String = ""
    End Class

    ''' <summary>
    ''' Has the same eleven properties, with the same defaults, as SHARCTextBox.
    ''' </summary>
    Public Class SHARCDropDownList
        Inherits DropDownList
        Public Property FieldName As String = ""
        Public Property TableName As String = ""
        Public Property DataType As shDataType
        Public Property OperationGroup As String = ""
        Public Property QueryComparisionSymbol As String = "="
        Public Property PrimaryKeyColumn As Boolean
        Public Property filterGroupName As String = ""
        Public Property AssociatedLabel As String = ""
        Public Property FKTableName As String = ""
        Public Property FKIdFieldName As String = ""
        Public Property FKDescriptionFieldName As String = ""
    End Class

    ''' <summary>
    ''' Has the seven properties that all the column-mapped controls here share, without the label
    ''' and FK ones, plus IsGroupingColumn, which defaults to False.
    ''' </summary>
    Public Class SHARCCheckBox
        Inherits CheckBox
        Public Property FieldName As String = ""
        Public Property TableName As String = ""
        Public Property DataType As shDataType
        Public Property OperationGroup As String = ""
        Public Property QueryComparisionSymbol As String = "="
        Public Property PrimaryKeyColumn As Boolean
        Public Property filterGroupName As String = ""
        Public Property IsGroupingColumn As Boolean
    End Class

    ''' <summary>
    ''' The radio button, like the calendar below, carries only the seven shared column properties.
    ''' </summary>
    Public Class SHARCRadioButton
        Inherits RadioButton
        Public Property FieldName As String = ""
        Public Property TableName As String = ""
        Public Property DataType As shDataType
        Public Property OperationGroup As String = ""
        Public Property QueryComparisionSymbol As String = "="
        Public Property PrimaryKeyColumn As Boolean
        Public Property filterGroupName As String = ""
    End Class

    Public Class SHARCCalendar
        Inherits Calendar
        Public Property FieldName As String = ""
        Public Property TableName As String = ""
        Public Property DataType As shDataType
        Public Property OperationGroup As String = ""
        Public Property QueryComparisionSymbol As String = "="
        Public Property PrimaryKeyColumn As Boolean
        Public Property filterGroupName As String = ""
    End Class

    ''' <summary>
    ''' The label has the seven shared column properties and also the TranslationKey that the
    ''' button, link and grid classes below carry.
    ''' </summary>
    Public Class SHARCLabel
        Inherits Label
        Public Property FieldName As String = ""
        Public Property TableName As String = ""
        Public Property DataType As shDataType
        Public Property OperationGroup As String = ""
        Public Property QueryComparisionSymbol As String = "="
        Public Property PrimaryKeyColumn As Boolean
        Public Property filterGroupName As String = ""
        Public Property TranslationKey As String = ""
    End Class

    ''' <summary>
    ''' The button, link button, hyperlink and grid classes carry only TranslationKey, empty by
    ''' default, and no column mapping.
    ''' </summary>
    Public Class SHARCButton
        Inherits Button
        Public Property TranslationKey As String = ""
    End Class

    Public Class SHARCLinkButton
        Inherits LinkButton
        Public Property TranslationKey As String = ""
    End Class

    Public Class SHARCLINK
        Inherits HyperLink
        Public Property TranslationKey As String = ""
    End Class

    Public Class SHARCDataGrid
        Inherits DataGrid
        Public Property TranslationKey As String = ""
    End Class
End Namespace
