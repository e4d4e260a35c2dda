''' <summary>
''' VAT conditions by the tax agency's code (condicion_iva.afip_id).
''' </summary>
Public Enum Afip_CondicionIVA
    Responsable_Inscripto = 1
    IVA_sujeto_exento = 4
    Monotributo = 6
End Enum
