''' <summary>
''' SQL parameter names of the unit master columns. Project-level imported, so file-level imports of
''' RenleTro.Velvalin.Core (whose UnitMaster is the record type) still take precedence.
''' </summary>
Namespace ParameterNames

    Public NotInheritable Class UnitMaster
        Public Const Inbound_Unit As String = "@InboundUnit"
        Public Const Outbound_Unit As String = "@OutboundUnit"
        Public Const Total_Material_Cost As String = "@TotalMaterialCost"
        Public Const Unused_Material_Amount As String = "@UnusedMaterialAmt"
        Public Const Material_Unit_of_Measure As String = "@MaterialUM"
        Public Const Output_Process As String = "@OutputProcess"
        Public Const PO_Nbr As String = "@PO_Nbr"
        Public Const TimeStamp As String = "@TimeStamp"
    End Class

    Public NotInheritable Class UserScanDetail
        Public Const ProductionRunNum As String = "@ProdRun"
    End Class

End Namespace
