' Holds shared string constants for the Business namespace: a data-store key, a default database
' name, category labels, description texts and a default transaction key. Because they are Public
' Const members of a module, callers can use them without qualifying the module name. Const values
' are copied into each referencing assembly at compile time, so changing any value requires
' rebuilding those assemblies before they see the new text. Nothing here holds state or depends on
' call order.
Namespace Business
  ''' <summary>
  '''   Constants and attritbutes used throughout the StrataFrame.
  ''' </summary>
  Public Module BusinessMod

#Region " Constants "

    ''' <summary>
    '''   The Key used to retrieve and store DataSources</summary>
    ''' <remarks>  Used by StrataFrame developers instead of the factual key to provide flexibility</remarks>
    Public Const DATABASE_KEY As String = "StrataFrameDataStore"

    ''' <summary>
    '''   Default Database Name</summary>
    Public Const DEFAULT_DATABASE As String = "StrataFrame"

    ''' <summary>
    ''' The category strings act as group labels. Two constants with identical text end up in the
    ''' same group when grouped by that text.
    ''' </summary>
    Public Const BUSINESS_CATEGORY_NAME As String = "StrataFrame: Business Layer"

    ''' <summary>
    ''' Has exactly the same text as BUSINESS_CATEGORY_NAME, so business rule members and business
    ''' layer members share one group. Changing only one of the two splits them apart.
    ''' </summary>
    Public Const BUSINESSRULES_CATEGORY_NAME As String = "StrataFrame: Business Layer"

    Public Const DATA_CATEGORY_NAME As String = "StrataFrame: Data Layer"

    Public Const NONEDITABLE_CATEGORY_NAME As String = "StrataFrame: Non-Editable"

    ''' <summary>
    ''' Has the same text as FORM_FRAMEWORK_CATEGORY, so editor and form framework members fall into
    ''' one group.
    ''' </summary>
    Public Const EDITOR_CATEGORY As String = "StrataFrame: Framework"

    Public Const EDITOR_POPULATION_CATEGORY As String = "StrataFrame: Item Population"

    Public Const EDITOR_MULTICOLUMNS_CATEGORY As String = "StrataFrame: Multi-Column"

    ''' <summary>
    ''' Keep this in step with EDITOR_CATEGORY if the two groups should stay merged.
    ''' </summary>
    Public Const FORM_FRAMEWORK_CATEGORY As String = "StrataFrame: Framework"

    Public Const FORM_ERRORPROVIDER_CATEGORY As String = "StrataFrame: Error Provider"

    Public Const FORM_BROKENRULES_CATEGORY As String = "StrataFrame: Broken Rules Handling"

    Public Const FORM_UIAUTOMATION_CATEGORY As String = "StrataFrame: User Interface Automation"

    Public Const FORM_LISTVIEWSORT_CATEGORY As String = "StrataFrame: Sorting"

    Public Const FORM_BROWSE_HEADER_CATEGORY As String = "StrataFrame: Browse Header"

    Public Const FORM_BROWSE_DATA_CATEGORY As String = "StrataFrame: Browse Data"

    Public Const FORM_BROWSE_LAYOUT As String = "StrataFrame: Form Layout"

    Public Const FORM_BROWSE_KEYS As String = "StrataFrame: Key Shortcuts"

    Public Const FORM_CHILDDLG_CATEGORY As String = "StrataFrame: Child Form"

    Public Const LOCALIZATION_CATEGORY As String = "StrataFrame: Localization"

    Public Const FUNCTIONALITY_CATEGORY As String = "StrataFrame: Functionality"

    Public Const FORM_DETAILWINDOW_CATEGORY As String = "StrataFrame: Detail Window"

    Public Const EVENT_CATEGORY As String = "StrataFrame: Events"

    Public Const EDITOR_CATEGORY_CRUD As String = "StrataFrame: CRUD"

    Public Const EDITOR_CATEGORY_AUDITING As String = "StrataFrame: Auditing"

    Public Const INCLUDE_IN_FORM_CATEGORY As String = "StrataFrame: Form Include"

    Public Const REGISTRY_CATEGORY As String = "StrataFrame: Registry"

    Public Const CATEGORY_SECURITY As String = "StrataFrame: Security"

    ''' <summary>
    ''' The _DESC constants hold user-facing help text for the editor members they are named after.
    ''' </summary>
    Public Const EDITOR_BINDINGFIELD_DESC As String = "The field within the business object that is bound to the control."

    Public Const EDITOR_BINDINGFORMAT_DESC As String = "The format used to display the data when the data is bound to the control."

    ''' <summary>
    ''' Joining constant strings with &amp; inside a Const declaration still gives a compile-time
    ''' constant. The second piece starts with two spaces, so the joined text reads "control.
    ''' Should". The example {0:N3} is a composite format item, where index 0 wraps the N3 numeric
    ''' format.
    ''' </summary>
    Public Const EDITOR_WEBBINDINGFORMAT_DESC As String = _
                        "The format used to display the data when the data is bound to the control." & _
                        "  Should be in the format of {0:N3} rather than N3."

    Public Const EDITOR_BUSINESSOBJECT_DESC As String = "The business object to which this control is bound."

    Public Const EDITOR_BINDINGPROPERTY_DESC As String = "The property on this control to which the data is bound."

    ''' <summary>
    ''' The joined text also relies on the leading spaces of the second fragment to separate its two
    ''' sentences.
    ''' </summary>
    Public Const EDITOR_IGNOREMANAGE_DESC As String = _
       "If True, the control will ignore that auto manage editing state of the business object." & _
       "  The control will not be automatically enabled/disabled by the business object."

    ''' <summary>
    ''' The example type name inside the text is only part of the help string and is not resolved
    ''' here.
    ''' </summary>
    Public Const EDITOR_ENUMNAME_DESC As String = _
                "The full name of an enumeration (including the namespace) used to populate the item list in the " & _
                "control. (i.e. VelmeNex.StrataFrame.Messaging.InfoBoxFormType)"

    Public Const EDITOR_POPULATIONTYPE_DESC As String = "Determines how the items list will be populated."

    Public Const EDITOR_POPULATIONVALUEMEMBERDATATYPE_DESC As String = _
                 "Determines the data type of the ValueMember when being populated through the automated" & _
                 " PopulationDataSourceSettings using a BusinessObject type."

    Public Const EDITOR_POPULATIONDATASOURCESETTINGS_DESC As String = _
                  "Data source settings used when the population type is BusinessObject.  Determines " & _
                  "how the list will be populated using a business object."

    Public Const EDITOR_POPULATIONSORTED_DESC As String = "Sorts the items based on the display member."

    Public Const EDITOR_POPULATIONSORTDIRECTION_DESC As String = "The direction the sort will be performed."

    ''' <summary>
    ''' Per this text, the top-most item keeps first place whatever sort is set by
    ''' EDITOR_POPULATIONSORTED_DESC and EDITOR_POPULATIONSORTDIRECTION_DESC.
    ''' </summary>
    Public Const EDITOR_POPULATIONTOPMOSTITEM_DESC As String = _
                 "The top most value to be displayed in the list.  This item will appear as the first item " & _
                 "in the list regardless of sort order."

    Public Const EDITOR_WEBBINDINGDIRECTION_DESC As String = _
                 "Specified whether the data is bound from the control to the data, vice versa, or both."

    Public Const EDITOR_ENUMITEMSTOOMIT_DESC As String = "Items to omit from the list when populating via an enumeration."

    ''' <summary>
    ''' This text ties the number-as-capital option to EDITOR_SEPARATEPASCALCASE_DESC. It applies
    ''' only when Pascal-case separation is on.
    ''' </summary>
    Public Const EDITOR_ENUMTREATNUMBERASCAP_DESC As String = _
                "Determines if a number will be treated in the same fashion as an upper case letter.  This " & _
                "property is only valid if the EnumSeparatePascalCase is set to True."

    ''' <summary>
    ''' Per this text, the count caps how many spaces are added. For example, with a value of 1 only
    ''' the first break is spaced, while 0 separates every occurrence.
    ''' </summary>
    Public Const EDITOR_ENUMSEPARATEOCCURENCES_DESC As String = _
"The number of occurences of an upper case letter or number (EnumTreatNumberAsCap) to separate.  " & _
"This is the maximum number of spaces that will be added to the text.  If left at zero, this " & _
"property is ignored and all occurences will be separated."

    ''' <summary>
    ''' Per this text, each capital letter starts a new word. This is the option that the two
    ''' preceding descriptions depend on.
    ''' </summary>
    Public Const EDITOR_SEPARATEPASCALCASE_DESC As String = _
  "When True and populating a list with an enumeration, a space will be placed within the display " & _
  "value between each 'word' which is determined by a capital letter."

#Region "Data Binding Mode Properties "
    ''' <summary>
    ''' Covers the direction from control to data source. The next constant covers the opposite
    ''' direction.
    ''' </summary>
    Public Const EDITOR_BINDINGUPDATEMODE_DESC As String = _
  "Determines how the data source will be updated from the interaction with the control."

    ''' <summary>
    ''' Pairs with EDITOR_BINDINGUPDATEMODE_DESC and describes changes flowing from the data source
    ''' to the control.
    ''' </summary>
    Public Const EDITOR_CONTROLUPDATEMODE_DESC As String = _
    "Determines how changes to the data source will be propagated to the control."
#End Region

#Region " ListControls "
    ''' <summary>
    ''' Describes whether a list control fills itself again on each page postback instead of only on
    ''' the first load.
    ''' </summary>
    Public Const EDITOR_POPULATEONPOSTBACK_DESC As String = _
                  "Determines whether the list control should repopulate itself during page postbacks."

#End Region

#Region " Transaction "
    ''' <summary>
    ''' The default transaction key ID used for declaring a transaction.
    ''' </summary>
    Public Const DEFAULT_TRANSACTIONKEY As String = "DEF_TRANS_KEY"
#End Region


#End Region

  End Module

End Namespace
