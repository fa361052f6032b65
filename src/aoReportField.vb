''' <summary>
''' Holds the settings for one field of a report: its names, section and control, display, sort and
''' filter flags, format, and the operator and criteria used to filter it. Almost every property
''' just stores and returns its backing field. LabelSection is the exception: its setter also builds
''' LabelName from the current ControlName, so ControlName must be set first. Properties over Short
''' or String fields convert values on assignment, while properties over Object fields keep values
''' exactly as given.
''' </summary>
Public Class aoReportField
    Dim smReportName As String
    Dim smFieldName As String
    Dim smSection As String
    Dim smControlName As String
    ''' <summary>
    ''' Object fields like this one keep whatever is assigned, Nothing included, with no conversion.
    ''' </summary>
    Dim vmLabelSection As Object
    Dim vmLabelName As Object
    ''' <summary>
    ''' Short fields start at 0 until set, and the properties above them convert each assigned value
    ''' to Short.
    ''' </summary>
    Dim imLeftMargin As Short

    Dim imCenterSection As Short

    Dim smDataType As String
    Dim imDisplayOrder As Short
    Dim vmFieldFormat As Object

    Dim imDisplayShow As Short
    Dim imDisplayShowEdit As Short
    Dim imDisplayDefault As Short
    Dim imDisplaySort As Short
    Dim imDisplayFilter As Short

    Dim imAllowView As Short
    Dim imIsDataField As Short
    Dim imIncludeField As Short
    Dim imDisplayOriginal As Short
    Dim imHideControl As Short

    Dim vmOperator As Object
    Dim vmCriteria1 As Object
    Dim vmCriteria2 As Object

    Dim vmMandatory As Object
    Dim vmIsDefault As Object
    Dim vmIsVisible As Object
    Dim imFilterOrder As Short

    Dim imIndex As Short
    Dim imSortOrder As Short
    Dim imSortMandatory As Short
    Dim imSortDefault As Short

    ''' <summary>
    ''' These public fields have no logic in this class, and callers read and write them directly.
    ''' </summary>
    Public DisplayNull As Boolean
    Public OperatorIsNull As Boolean
    Public FilterSQL As String

    ''' <summary>
    ''' Starts as an empty string rather than Nothing, so FieldFormula returns "" until something
    ''' else is assigned.
    ''' </summary>
    Private Dim mFieldFormula As String = ""

    Public Property FieldFormula() As String
        Get
            Return mFieldFormula
        End Get
        Set(ByVal Value As String)
            mFieldFormula = Value
        End Set
    End Property

    ''' <summary>
    ''' With no As clause this property is Object-typed, and the value is converted to String on
    ''' set, so assigning 5 stores "5".
    ''' </summary>
    Public Property FieldName()
        Get
            FieldName = smFieldName
        End Get
        Set(ByVal vNewValue)
            smFieldName = vNewValue
        End Set
    End Property
    Public Property ControlName()
        Get
            ControlName = smControlName
        End Get
        Set(ByVal vNewValue)
            smControlName = vNewValue
        End Set
    End Property
    Public Property ReportName()
        Get
            ReportName = smReportName
        End Get
        Set(ByVal vNewValue)
            smReportName = vNewValue
        End Set
    End Property
    Public Property Section()
        Get
            Section = smSection
        End Get
        Set(ByVal vNewValue)
            smSection = vNewValue
        End Set
    End Property

    Public Property DataType()
        Get
            DataType = smDataType
        End Get
        Set(ByVal vNewValue)
            smDataType = vNewValue
        End Set
    End Property
    ''' <summary>
    ''' Assigning "3" stores 3. A non-numeric string, or a value above 32767, throws here on set
    ''' rather than later on use.
    ''' </summary>
    Public Property DisplayOrder()
        Get
            DisplayOrder = imDisplayOrder
        End Get
        Set(ByVal vNewValue)
            imDisplayOrder = vNewValue
        End Set
    End Property
    ''' <summary>
    ''' The format is kept unconverted, so its type is whatever the caller stored.
    ''' </summary>
    Public Property FieldFormat()
        Get
            FieldFormat = vmFieldFormat
        End Get
        Set(ByVal vNewValue)
            vmFieldFormat = vNewValue
        End Set
    End Property
    Public Property DisplayShow()
        Get
            DisplayShow = imDisplayShow
        End Get
        Set(ByVal vNewValue)
            imDisplayShow = vNewValue
        End Set
    End Property
    Public Property DisplayShowEdit()
        Get
            DisplayShowEdit = imDisplayShowEdit
        End Get
        Set(ByVal vNewValue)
            imDisplayShowEdit = vNewValue
        End Set
    End Property
    Public Property DisplaySort()
        Get
            DisplaySort = imDisplaySort
        End Get
        Set(ByVal vNewValue)
            imDisplaySort = vNewValue
        End Set
    End Property
    Public Property DisplayFilter()
        Get
            DisplayFilter = imDisplayFilter
        End Get
        Set(ByVal vNewValue)
            imDisplayFilter = vNewValue
        End Set
    End Property
    Public Property AllowView()
        Get
            AllowView = imAllowView
        End Get
        Set(ByVal vNewValue)
            imAllowView = vNewValue
        End Set
    End Property

    Public Property IsDataField()
        Get
            IsDataField = imIsDataField
        End Get
        Set(ByVal vNewValue)
            imIsDataField = vNewValue
        End Set
    End Property

    ''' <summary>
    ''' Carries the suffix because Operator is a reserved word in Visual Basic. The value is stored
    ''' unconverted.
    ''' </summary>
    Public Property Operator_Renamed()
        Get
            Return vmOperator
        End Get
        Set(ByVal vNewValue)
            vmOperator = vNewValue
        End Set
    End Property
    Public Property Criteria1()
        Get
            Criteria1 = vmCriteria1
        End Get
        Set(ByVal vNewValue)
            vmCriteria1 = vNewValue
        End Set
    End Property
    Public Property Criteria2()
        Get
            Criteria2 = vmCriteria2
        End Get
        Set(ByVal vNewValue)
            vmCriteria2 = vNewValue
        End Set
    End Property

    ''' <summary>
    ''' Mandatory and IsDefault hold Object values unconverted, so readers must handle whatever type
    ''' was stored.
    ''' </summary>
    Public Property Mandatory()
        Get
            Return vmMandatory
        End Get
        Set(ByVal vNewValue)
            vmMandatory = vNewValue
        End Set
    End Property
    Public Property IsDefault()
        Get
            Return vmIsDefault
        End Get
        Set(ByVal vNewValue)
            vmIsDefault = vNewValue
        End Set
    End Property

    Public Property FilterOrder()
        Get
            FilterOrder = imFilterOrder
        End Get
        Set(ByVal vNewValue)
            imFilterOrder = vNewValue
        End Set
    End Property
    ''' <summary>
    ''' Like the other Short-backed properties, this throws on set when the value cannot be
    ''' converted to Short.
    ''' </summary>
    Public Property Index()
        Get
            Index = imIndex
        End Get
        Set(ByVal vNewValue)
            imIndex = vNewValue
        End Set
    End Property
    Public Property SortOrder()
        Get
            SortOrder = imSortOrder
        End Get
        Set(ByVal vNewValue)
            imSortOrder = vNewValue
        End Set
    End Property
    Public Property SortMandatory()
        Get
            SortMandatory = imSortMandatory
        End Get
        Set(ByVal vNewValue)
            imSortMandatory = vNewValue
        End Set
    End Property
    Public Property SortDefault()
        Get
            SortDefault = imSortDefault
        End Get
        Set(ByVal vNewValue)
            imSortDefault = vNewValue
        End Set
    End Property
    ''' <summary>
    ''' Declared As Object but backed by a Short, so the getter returns a boxed Short, and setting
    ''' True stores -1 while False stores 0.
    ''' </summary>
    Public Property HideControl As Object
        Get
            Return imHideControl
        End Get
        Set(value As Object)
            imHideControl = value
        End Set
    End Property

    ''' <summary>
    ''' Assign ControlName before this property, because the setter reads ControlName at that
    ''' moment.
    ''' </summary>
    Public Property LabelSection()
        Get
            LabelSection = vmLabelSection
        End Get
        Set(ByVal vNewValue)
            vmLabelSection = vNewValue
            ' With ControlName "txtQty" this gives "LabtxtQty". If ControlName is Nothing the
            ' result is just "Lab", and later changes to ControlName do not update it.
            vmLabelName = "Lab" & ControlName

        End Set
    End Property
    ''' <summary>
    ''' Stays Nothing until LabelSection is first assigned, since that setter is the only place that
    ''' writes the field.
    ''' </summary>
    Public ReadOnly Property LabelName() As Object
        Get
            LabelName = vmLabelName
        End Get
    End Property
    ''' <summary>
    ''' The conversion to Short rounds to the nearest even number, so setting 2.5 stores 2 and
    ''' setting 3.5 stores 4.
    ''' </summary>
    Public Property LeftMargin() As Object
        Get
            LeftMargin = imLeftMargin
        End Get
        Set(ByVal Value As Object)
            imLeftMargin = Value
        End Set
    End Property

    ''' <summary>
    ''' Reading this returns a boxed Short, so comparing it with True needs the value -1, not 1.
    ''' </summary>
    Public Property CenterSection As Object
        Get
            Return imCenterSection
        End Get
        Set(Value As Object)
            imCenterSection = Value
        End Set
    End Property

    Public Property IncludeField As Object
        Get
            Return imIncludeField
        End Get
        Set(value As Object)
            imIncludeField = value
        End Set
    End Property

    ''' <summary>
    ''' Behaves like IncludeField: any assigned value is converted to Short, and a non-numeric
    ''' string throws.
    ''' </summary>
    Public Property DisplayOriginal As Object
        Get
            Return imDisplayOriginal
        End Get
        Set(value As Object)
            imDisplayOriginal = value
        End Set
    End Property


    ''' <summary>
    ''' Like the other display flags it is stored as a Short, so True becomes -1 and False becomes
    ''' 0.
    ''' </summary>
    Public Property DisplayDefault()
        Get
            DisplayDefault = imDisplayDefault
        End Get
        Set(ByVal vNewValue)
            imDisplayDefault = vNewValue
        End Set
    End Property
End Class
