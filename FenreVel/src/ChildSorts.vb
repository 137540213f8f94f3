' Names four orders for sorting children: folder, title, date, page order.
Option Strict On

Public Enum ChildSorts
    ByFolder
    ByTitle
    ByDate
    ByPageOrder
End Enum
