' Types the page declares fields of and never uses.
Namespace POSInventoryPOROModule
    Public Class Document_Data
    End Class

    Public Class POSInventoryPOROModule
    End Class
End Namespace

Namespace pRoMiSeLanguage
    Public Class Language_Data
    End Class
End Namespace

Namespace ClsWebInventory
    Public Class PropertyValue_Data
    End Class
End Namespace
