''' <summary>
''' Names two barcode rendering choices, stored as the integers 0 and 1.
''' </summary>
Friend Enum BarcodeRenderMode As Integer
    Jan13 = 0
    Gtin14DataBarLimited = 1
End Enum
