''' <summary>
''' Which form of a record's user-defined fields GetUDF returns. 0 to 4 follow the
''' ConfigurableFields return types of the business layer (with structure, only values, only
''' structure, structure with options, all). Several names share one value, so Enum.ToString of a
''' shared value gives any one of them.
''' </summary>
Public Enum CPUDFReturnType As Byte

    ' The UDF document with its structure and values, the form each entity's GetUDF returns by
    ' default. 0 is also the default of ApiUDF.GetUDF.
    URTDefault = 0
    SchemaAndData = 0
    XML = 0
    XmlData = 0
    XMLReturn = 0
    CPUDFReturnType_XML = 0
    Internal = 0
    Formatted = 0
    Text = 0
    CPUDFReturnType_Label = 0
    ALL = 0
    CPUDFRetWrite = 0
    CP5Format = 0
    UDFStructureByText = 0
    UDFStructureByValue = 0

    ' Values only.
    Values = 1
    RetValues = 1
    Value = 1
    GetDefinedData = 1

    ' Structure only: the field definitions, without the record id or values.
    URTmetaFields = 2
    XMLSchema = 2

    ' Structure with the options of the code fields. ApiUDF.GetUDF also loads the options for 4,
    ' the structure with values and options.
    URTmetaOptions = 3

    ' Structure of a new record with empty values.
    RetNewEmptyValues = 5

    ' Structure with the default values, without the record id.
    RetDefault = 6

    ' Default values of a new record.
    RetNewDefValues = 7

    ' The values as the user configured them, empty nodes removed.
    RetUserConfig = 8

    ' Values for date and time retrieval, the one option the resource web service accepts without
    ' a workgroup.
    CPUDFReturnType_GETDATETIME = 9
End Enum
