' Enums that the Functions pieces name; their stored codes where the code shows them.
Public Enum GLAccountType
    All = 0
    Bank = 10
    AR = 11
    CurrentAsset = 12
    FixedAsset = 13
    OtherAsset = 14
    AP = 20
    CurrentLiability = 21
    LongTermLiability = 22
    CreditCard = 23
    EquityNoClose = 30
    EquityClose = 31
    RetainedEarnings = 32
    Income = 40
    IncomeOther = 41
    COGS = 50
    Expenses = 51
    ExpensesOther = 52
End Enum

Public Enum DefaultAccountType
    AdvanceBilling
    AP
    AR
    Cash
    Expense
    PurchaseDiscounts
    Sales
    UnappliedCash
    WriteOff
    WIPExpense
End Enum

Public Enum TaskRestriction
    BudgetOnly = 1
End Enum

Public Enum ProjectActiveStatus
    All = 0
End Enum

Public Enum TaxType
    NotTaxable
    Task
    Project
    Service
End Enum

' ValidBillingBase and ValidBillingBaseAdjBase return 0 for an unknown name.
Public Enum BillingBase
    GrossPlus = 1
    GrossMinus
    NetPlus
    NetMinus
End Enum

Public Enum BillingBaseAdjBase
    Net = 1
    Gross
End Enum

Public Enum UserType
    All
    Contact
    Employee
End Enum

Public Enum taskStatus
    InProcess
    Alert
    [Stop]
End Enum

' The card processor codes that ChargeMgr.CCProcessor takes.
Public Enum enumCCProcessors
    _AuthorizeDotNet = 1
    _VeriSign_PayFlow = 2
    _iATS = 3
End Enum
