''' <summary>
''' Revenue recognition method of an engagement, stored as the three flags RRChg, RRExpChg and
''' RRTimeChg. 0 is no method chosen: an unrecognised input converts to it.
''' </summary>
Public Enum CPRevRecMethod

    ' Revenue recognised at account level on time and expense: the RRChg flag.
    Account_Level_T_E_Only = 1
    Transaction = 1
    RevRecMethodProduct = 1

    ' Deliverable: the RRExpChg flag.
    Deliverable = 2
    Expense = 2
    RevRecMethodExpense = 2

    ' Vendor deliverable: the RRTimeChg flag.
    Vendor_Deliverable = 3
    EngagementTime = 3
    RevRecMethodTime = 3

    ' No method, manual or off: none of the three flags.
    No_Method_M_Off = 4
    Task = 4
    RevRecMethodTE = 4
End Enum
