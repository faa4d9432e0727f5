' Models a batch report as a class of string fields, turns selected property names into string
' constants through expression trees in R, and uses those constants as dictionary keys.
' ReportBatchResponseMapping pairs each N.x key with the name of the matching Response property.
' AddBatchTotals takes a dictionary keyed by those same property names. It adds net per-brand
' totals for Visa, MC, Amex and Discover, then writes the six summary fields again from the brand
' values. Both methods rely on R's shared fields, which are initialized before any of them is
' first read.
Imports System.Linq.Expressions
Imports Newtonsoft.Json

Namespace xCore.xGateway
''' <summary>
''' Acts only as a container: its sole member is the nested Response class, so callers reach
''' ReportBatch.Response and ReportBatch.Response.R.
''' </summary>
Public Class ReportBatch

#Region "Response"

    ''' <summary>
    ''' Every field, counts and amounts alike, is typed String, so this type does no numeric
    ''' parsing; AddBatchTotals does its arithmetic on dictionary values, not on Response instances.
    ''' The property names also serve as dictionary keys through R, so renaming a property changes
    ''' the key string R yields.
    ''' </summary>
    Public Class Response

        Public Property Merchant_Info As String
        Public Property Batch As String
        ''' <summary>
        ''' Date and time stay as text exactly as received; nothing in this class parses them.
        ''' </summary>
        Public Property Batch_Date As String
        Public Property Batch_Time As String
        ''' <summary>
        ''' Of the summary fields from Total_Count through Debit_Amount, AddBatchTotals recomputes
        ''' the Sale, Credit and Total pairs from brand values, while Debit_Count and Debit_Amount
        ''' keep whatever the dictionary already holds.
        ''' </summary>
        Public Property Total_Count As String
        Public Property Total_Amount As String
        Public Property Sale_Count As String
        Public Property Sale_Amount As String
        Public Property Credit_Count As String
        Public Property Credit_Amount As String
        Public Property Debit_Count As String
        Public Property Debit_Amount As String
        Public Property Visa_MC_Disc_Count As String
        Public Property Visa_MC_Disc_Amount As String
        Public Property Credit_Card_Count As String
        Public Property Credit_Card_Amount As String
        Public Property EMV_Pin_Count As String
        Public Property EBT_Count As String
        Public Property EBT_Amount As String
        Public Property Amex_Count As String
        Public Property Amex_Amount As String
        Public Property EMV_Pin_Amount As String
        Public Property Visa_Sale_Count As String
        Public Property Visa_Sale_Amount As String
        Public Property Visa_Credit_Count As String
        Public Property Visa_Credit_Amount As String
        ''' <summary>
        ''' Spelled with a lowercase s; R names its fields Visa_DS_..., which VB resolves to these
        ''' properties because identifiers are case-insensitive, but the strings R produces keep
        ''' this declared spelling.
        ''' </summary>
        Public Property Visa_Ds_Sale_Count As String
        Public Property Visa_Ds_Sale_Amount As String
        Public Property Visa_Ds_Credit_Count As String
        Public Property Visa_Ds_Credit_Amount As String
        Public Property MC_Sale_Count As String
        Public Property MC_Sale_Amount As String
        Public Property MC_Credit_Count As String
        Public Property MC_Credit_Amount As String
        Public Property Discover_Sale_Count As String
        Public Property Discover_Sale_Amount As String
        Public Property Discover_Credit_Count As String
        Public Property Discover_Credit_Amount As String
        Public Property Amex_Sale_Count As String
        Public Property Amex_Sale_Amount As String
        Public Property Amex_Credit_Count As String
        Public Property Amex_Credit_Amount As String
        Public Property EBT_Sale_Count As String
        Public Property EBT_Sale_Amount As String
        Public Property EBT_Credit_Count As String
        Public Property EBT_Credit_Amount As String
        Public Property Debit_Sale_Count As String
        Public Property Debit_Sale_Amount As String
        Public Property Debit_Credit_Count As String
        Public Property Debit_Credit_Amount As String
        Public Property EMV_Pin_Sale_Count As String
        Public Property EMV_Pin_Sale_Amount As String
        Public Property EMV_Pin_Credit_Count As String
        Public Property EMV_Pin_Credit_Amount As String
        Public Property Diners_Sale_Count As String
        Public Property Diners_Sale_Amount As String
        Public Property Diners_Credit_Count As String
        Public Property Diners_Credit_Amount As String
        Public Property CB_Sale_Count As String
        Public Property CB_Sale_Amount As String
        Public Property CB_Credit_Count As String
        Public Property CB_Credit_Amount As String
        Public Property JCB_Sale_Count As String
        Public Property JCB_Sale_Amount As String
        Public Property JCB_Credit_Count As String
        Public Property JCB_Credit_Amount As String
        Public Property Gift_Sale_Count As String
        Public Property Gift_Sale_Amount As String
        Public Property Gift_Credit_Count As String
        Public Property Gift_Credit_Amount As String
        Public Property Other_Sale_Count As String
        Public Property Other_Sale_Amount As String
        Public Property Other_Credit_Count As String
        Public Property Other_Credit_Amount As String
        Public Property Check_Sale_Count As String
        Public Property Check_Sale_Amount As String
        Public Property Other2_Sale_Count As String
        Public Property Other2_Sale_Amount As String
        Public Property Other2_Credit_Count As String
        Public Property Other2_Credit_Amount As String


#Region "Initialize"

        ''' <summary>
        ''' Builds a new dictionary on every call, so a caller can change the result without
        ''' affecting later calls. In each pair the N.x key comes first and an R constant second, so
        ''' the values are Response property names such as "Batch" or "Visa_Ds_Sale_Count". Pairs
        ''' cover the batch header, the summary totals and the Visa, Visa DS, MC, Discover, Diners,
        ''' Amex, EBT, Debit and EMV PIN fields; Merchant_Info and the CB, JCB, Gift, Other, Check
        ''' and Other2 fields have no pair here.
        ''' </summary>
        Public Shared Function ReportBatchResponseMapping() As solvodexDictionary
            ' The From initializer calls the dictionary's Add once for each pair, in the order
            ' listed, and reads R's shared fields as it goes.
            Return New solvodexDictionary From
                {
                    {N.xBatch, R.Batch},
                    {N.xBatchDate, R.Batch_Date},
                    {N.xBatchTime, R.Batch_Time},
                    {N.xTotalCount, R.Total_Count},
                    {N.xTotalAmount, R.Total_Amount},
                    {N.xSaleCount, R.Sale_Count},
                    {N.xSaleAmount, R.Sale_Amount},
                    {N.xCreditCount, R.Credit_Count},
                    {N.xCreditAmount, R.Credit_Amount},
                    {N.xDebitCount, R.Debit_Count},
                    {N.xDebitAmount, R.Debit_Amount},
                    {N.xVisaMcDiscCount, R.Visa_MC_Disc_Count},
                    {N.xVisaMcDiscAmount, R.Visa_MC_Disc_Amount},
                    {N.xCreditCardCount, R.Credit_Card_Count},
                    {N.xCreditCardAmount, R.Credit_Card_Amount},
                    {N.xEMVPinCount, R.EMV_Pin_Count},
                    {N.xEMVPinAmount, R.EMV_Pin_Amount},
                    {N.xEBTCount, R.EBT_Count},
                    {N.xEBTAmount, R.EBT_Amount},
                    {N.xAmexCount, R.Amex_Count},
                    {N.xAmexAmount, R.Amex_Amount},
                    {N.xVisaSaleCount, R.Visa_Sale_Count},
                    {N.xVisaSaleAmount, R.Visa_Sale_Amount},
                    {N.xVisaCreditCount, R.Visa_Credit_Count},
                    {N.xVisaCreditAmount, R.Visa_Credit_Amount},
                    {N.xVisaDSSaleCount, R.Visa_DS_Sale_Count},
                    {N.xVisaDSSaleAmount, R.Visa_DS_Sale_Amount},
                    {N.xVisaDSCreditCount, R.Visa_DS_Credit_Count},
                    {N.xVisaDSCreditAmount, R.Visa_DS_Credit_Amount},
                    {N.xMCSaleCount, R.MC_Sale_Count},
                    {N.xMCSaleAmount, R.MC_Sale_Amount},
                    {N.xMCCreditCount, R.MC_Credit_Count},
                    {N.xMCCreditAmount, R.MC_Credit_Amount},
                    {N.xDiscoverSaleCount, R.Discover_Sale_Count},
                    {N.xDiscoverSaleAmount, R.Discover_Sale_Amount},
                    {N.xDiscoverCreditCount, R.Discover_Credit_Count},
                    {N.xDiscoverCreditAmount, R.Discover_Credit_Amount},
                    {N.xDinersSaleCount, R.Diners_Sale_Count},
                    {N.xDinersSaleAmount, R.Diners_Sale_Amount},
                    {N.xDinersCreditCount, R.Diners_Credit_Count},
                    {N.xDinersCreditAmount, R.Diners_Credit_Amount},
                    {N.xAmexSaleCount, R.Amex_Sale_Count},
                    {N.xAmexSaleAmount, R.Amex_Sale_Amount},
                    {N.xAmexCreditCount, R.Amex_Credit_Count},
                    {N.xAmexCreditAmount, R.Amex_Credit_Amount},
                    {N.xEBTSaleCount, R.EBT_Sale_Count},
                    {N.xEBTSaleAmount, R.EBT_Sale_Amount},
                    {N.xEBTCreditCount, R.EBT_Credit_Count},
                    {N.xEBTCreditAmount, R.EBT_Credit_Amount},
                    {N.xDebitSaleCount, R.Debit_Sale_Count},
                    {N.xDebitSaleAmount, R.Debit_Sale_Amount},
                    {N.xDebitCreditCount, R.Debit_Credit_Count},
                    {N.xDebitCreditAmount, R.Debit_Credit_Amount},
                    {N.xEMVPinSaleCount, R.EMV_Pin_Sale_Count},
                    {N.xEMVPinSaleAmount, R.EMV_Pin_Sale_Amount},
                    {N.xEMVPinCreditCount, R.EMV_Pin_Credit_Count},
                    {N.xEMVPinCreditAmount, R.EMV_Pin_Credit_Amount}
                }
        End Function

#End Region

#Region "Methods"

        ''' <summary>
        ''' Works in place on Data. It reads brand values by R names, adds eight per-brand net keys,
        ''' then writes the six summary keys again, and returns the same instance. Only Visa, MC,
        ''' Amex and Discover feed the sums; Visa DS, Diners, EBT, Debit and EMV PIN entries in Data
        ''' play no part. Counts pass through NzInt with a fallback argument of 0 and then Nz with a
        ''' fallback of "". Amounts pass through NzDec with a fallback of 0 and then FormatCurrency,
        ''' so amount values written back are strings.
        ''' </summary>
        Public Shared Function AddBatchTotals(ByVal Data As solvodexDictionary) As solvodexDictionary

            'Individual Totals
            Data.Add("Visa_Total_Count", solvodexCore.Nz(solvodexCore.NzInt(Data(R.Visa_Sale_Count), 0) - solvodexCore.NzInt(Data(R.Visa_Credit_Count), 0), ""))
            ' A brand's net count is its sales minus its credits: MC_Sale_Count "8" and
            ' MC_Credit_Count "3" give 5, which Nz wraps before it is stored under MC_Total_Count.
            ' The Visa line above and the Amex and Discover lines below follow the same pattern.
            Data.Add("MC_Total_Count", solvodexCore.Nz(solvodexCore.NzInt(Data(R.MC_Sale_Count), 0) - solvodexCore.NzInt(Data(R.MC_Credit_Count), 0), ""))
            Data.Add("Amex_Total_Count", solvodexCore.Nz(solvodexCore.NzInt(Data(R.Amex_Sale_Count), 0) - solvodexCore.NzInt(Data(R.Amex_Credit_Count), 0), ""))
            Data.Add("Discover_Total_Count", solvodexCore.Nz(solvodexCore.NzInt(Data(R.Discover_Sale_Count), 0) - solvodexCore.NzInt(Data(R.Discover_Credit_Count), 0), ""))
            ' Net amounts subtract as Decimal before any formatting, so rounding waits until
            ' FormatCurrency. For example, Visa_Sale_Amount "100.00" and Visa_Credit_Amount
            ' "25.50" give 74.50, rendered with the current culture's currency symbol and digits,
            ' such as "$74.50" under en-US. A negative net follows the culture's negative currency
            ' pattern.
            Data.Add("Visa_Total_Amount", FormatCurrency(solvodexCore.NzDec(Data(R.Visa_Sale_Amount), 0) - solvodexCore.NzDec(Data(R.Visa_Credit_Amount), 0)))
            Data.Add("MC_Total_Amount", FormatCurrency(solvodexCore.NzDec(Data(R.MC_Sale_Amount), 0) - solvodexCore.NzDec(Data(R.MC_Credit_Amount), 0)))
            Data.Add("Amex_Total_Amount", FormatCurrency(solvodexCore.NzDec(Data(R.Amex_Sale_Amount), 0) - solvodexCore.NzDec(Data(R.Amex_Credit_Amount), 0)))
            Data.Add("Discover_Total_Amount", FormatCurrency(solvodexCore.NzDec(Data(R.Discover_Sale_Amount), 0) - solvodexCore.NzDec(Data(R.Discover_Credit_Amount), 0)))

            'Grand Totals
            Data.AddOrUpdate("Sale_Count", solvodexCore.Nz(solvodexCore.NzInt(Data(R.Visa_Sale_Count), 0) + solvodexCore.NzInt(Data(R.MC_Sale_Count), 0) + solvodexCore.NzInt(Data(R.Amex_Sale_Count), 0) + solvodexCore.NzInt(Data(R.Discover_Sale_Count), 0), ""), False)
            ' Credit_Count sums the four brand credit counts, as the Sale_Count line above does
            ' for sales; both go through AddOrUpdate because ReportBatchResponseMapping also
            ' targets these names, so the keys can already be present. Example: credits of 2, 1, 0
            ' and 0 for Visa, MC, Amex and Discover give 3.
            Data.AddOrUpdate("Credit_Count", solvodexCore.Nz(solvodexCore.NzInt(Data(R.Visa_Credit_Count), 0) + solvodexCore.NzInt(Data(R.MC_Credit_Count), 0) + solvodexCore.NzInt(Data(R.Amex_Credit_Count), 0) + solvodexCore.NzInt(Data(R.Discover_Credit_Count), 0), ""), False)
            ' Must follow the two lines above: R.Sale_Count and R.Credit_Count equal the literals
            ' "Sale_Count" and "Credit_Count", so this reads the sums just written. It adds
            ' credits to sales, so 20 sales and 3 credits give a Total_Count of 23, whereas the
            ' per-brand counts subtract.
            Data.AddOrUpdate("Total_Count", solvodexCore.Nz(solvodexCore.NzInt(Data(R.Sale_Count), 0) + solvodexCore.NzInt(Data(R.Credit_Count), 0), ""), False)
            ' Sums the four brands' sale amounts as Decimal and formats once: 300.00 + 150.00 +
            ' 50.00 + 0 gives 500.00 before FormatCurrency turns it into text.
            Data.AddOrUpdate("Sale_Amount", FormatCurrency(solvodexCore.NzDec(Data(R.Visa_Sale_Amount), 0) + solvodexCore.NzDec(Data(R.MC_Sale_Amount), 0) + solvodexCore.NzDec(Data(R.Amex_Sale_Amount), 0) + solvodexCore.NzDec(Data(R.Discover_Sale_Amount), 0)), False)
            Data.AddOrUpdate("Credit_Amount", FormatCurrency(solvodexCore.NzDec(Data(R.Visa_Credit_Amount), 0) + solvodexCore.NzDec(Data(R.MC_Credit_Amount), 0) + solvodexCore.NzDec(Data(R.Amex_Credit_Amount), 0) + solvodexCore.NzDec(Data(R.Discover_Credit_Amount), 0)), False)
            ' Reads the Sale_Amount and Credit_Amount values written on the two lines above, so it
            ' has to stay after them. It nets credits against sales: 500.00 in sales and 40.00 in
            ' credits give 460.00 before formatting.
            Data.AddOrUpdate("Total_Amount", FormatCurrency(solvodexCore.NzDec(Data(R.Sale_Amount), 0) - solvodexCore.NzDec(Data(R.Credit_Amount), 0)), False)

            ' Returns the dictionary it received, so a caller holding the original reference
            ' already sees every added and rewritten key.
            Return Data

        End Function

#End Region

        ''' <summary>
        ''' An explicit parameterless constructor with an empty body; it acts like the implicit
        ''' default and leaves every property Nothing.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Holds one shared read-only string per covered Response property, each equal to that
        ''' property's declared name, so keys come from the compiler instead of hand-typed literals.
        ''' Merchant_Info has no field here. The fields are set before any of them is first read,
        ''' and never change after that.
        ''' </summary>
        Public NotInheritable Class R
            ''' <summary>
            ''' Converting the lambda to Expression(Of Func(Of Response, String)) makes the compiler
            ''' build an expression tree instead of a delegate. Its Body is the MemberExpression for
            ''' the property access, and Member.Name yields "Batch". Renaming the property without
            ''' updating this lambda fails to compile; a rename that updates it changes the string
            ''' too. DirectCast throws InvalidCastException if the body is anything but a plain
            ''' member access.
            ''' </summary>
            Public Shared ReadOnly Batch As String = DirectCast(CType(Function(x As Response) x.Batch, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Batch_Date As String = DirectCast(CType(Function(x As Response) x.Batch_Date, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Batch_Time As String = DirectCast(CType(Function(x As Response) x.Batch_Time, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            ''' <summary>
            ''' Total_Amount, Total_Count, Sale_Amount, Sale_Count, Credit_Amount and Credit_Count
            ''' give the same strings AddBatchTotals passes as literals to AddOrUpdate, which is why
            ''' its later reads through R see the values it just wrote.
            ''' </summary>
            Public Shared ReadOnly Total_Amount As String = DirectCast(CType(Function(x As Response) x.Total_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Total_Count As String = DirectCast(CType(Function(x As Response) x.Total_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Sale_Amount As String = DirectCast(CType(Function(x As Response) x.Sale_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Sale_Count As String = DirectCast(CType(Function(x As Response) x.Sale_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Credit_Amount As String = DirectCast(CType(Function(x As Response) x.Credit_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Credit_Count As String = DirectCast(CType(Function(x As Response) x.Credit_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Debit_Amount As String = DirectCast(CType(Function(x As Response) x.Debit_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Debit_Count As String = DirectCast(CType(Function(x As Response) x.Debit_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Visa_MC_Disc_Amount As String = DirectCast(CType(Function(x As Response) x.Visa_MC_Disc_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Visa_MC_Disc_Count As String = DirectCast(CType(Function(x As Response) x.Visa_MC_Disc_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Credit_Card_Amount As String = DirectCast(CType(Function(x As Response) x.Credit_Card_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Credit_Card_Count As String = DirectCast(CType(Function(x As Response) x.Credit_Card_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            ''' <summary>
            ''' EMV_Pin_Amount and EMV_Pin_Count appear here and in the mapping, but the sums in
            ''' AddBatchTotals do not read them.
            ''' </summary>
            Public Shared ReadOnly EMV_Pin_Amount As String = DirectCast(CType(Function(x As Response) x.EMV_Pin_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly EMV_Pin_Count As String = DirectCast(CType(Function(x As Response) x.EMV_Pin_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly EBT_Amount As String = DirectCast(CType(Function(x As Response) x.EBT_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly EBT_Count As String = DirectCast(CType(Function(x As Response) x.EBT_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Amex_Amount As String = DirectCast(CType(Function(x As Response) x.Amex_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Amex_Count As String = DirectCast(CType(Function(x As Response) x.Amex_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Visa_Sale_Count As String = DirectCast(CType(Function(x As Response) x.Visa_Sale_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Visa_Sale_Amount As String = DirectCast(CType(Function(x As Response) x.Visa_Sale_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Visa_Credit_Count As String = DirectCast(CType(Function(x As Response) x.Visa_Credit_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Visa_Credit_Amount As String = DirectCast(CType(Function(x As Response) x.Visa_Credit_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            ''' <summary>
            ''' The field is named with DS while the lambda reads Visa_Ds_Sale_Count; VB treats both
            ''' spellings as one identifier, and Member.Name returns the declared name, so the value
            ''' is "Visa_Ds_Sale_Count". The same holds for the three Visa DS fields below.
            ''' </summary>
            Public Shared ReadOnly Visa_DS_Sale_Count As String = DirectCast(CType(Function(x As Response) x.Visa_Ds_Sale_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Visa_DS_Sale_Amount As String = DirectCast(CType(Function(x As Response) x.Visa_Ds_Sale_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Visa_DS_Credit_Count As String = DirectCast(CType(Function(x As Response) x.Visa_Ds_Credit_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Visa_DS_Credit_Amount As String = DirectCast(CType(Function(x As Response) x.Visa_Ds_Credit_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            ''' <summary>
            ''' These MC constants are the keys AddBatchTotals reads for MC_Total_Count,
            ''' MC_Total_Amount and the MC share of the grand totals.
            ''' </summary>
            Public Shared ReadOnly MC_Sale_Count As String = DirectCast(CType(Function(x As Response) x.MC_Sale_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly MC_Sale_Amount As String = DirectCast(CType(Function(x As Response) x.MC_Sale_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly MC_Credit_Count As String = DirectCast(CType(Function(x As Response) x.MC_Credit_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly MC_Credit_Amount As String = DirectCast(CType(Function(x As Response) x.MC_Credit_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Discover_Sale_Count As String = DirectCast(CType(Function(x As Response) x.Discover_Sale_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Discover_Sale_Amount As String = DirectCast(CType(Function(x As Response) x.Discover_Sale_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Discover_Credit_Count As String = DirectCast(CType(Function(x As Response) x.Discover_Credit_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Discover_Credit_Amount As String = DirectCast(CType(Function(x As Response) x.Discover_Credit_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Amex_Sale_Count As String = DirectCast(CType(Function(x As Response) x.Amex_Sale_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Amex_Sale_Amount As String = DirectCast(CType(Function(x As Response) x.Amex_Sale_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Amex_Credit_Count As String = DirectCast(CType(Function(x As Response) x.Amex_Credit_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Amex_Credit_Amount As String = DirectCast(CType(Function(x As Response) x.Amex_Credit_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly EBT_Sale_Count As String = DirectCast(CType(Function(x As Response) x.EBT_Sale_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly EBT_Sale_Amount As String = DirectCast(CType(Function(x As Response) x.EBT_Sale_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly EBT_Credit_Count As String = DirectCast(CType(Function(x As Response) x.EBT_Credit_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly EBT_Credit_Amount As String = DirectCast(CType(Function(x As Response) x.EBT_Credit_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Debit_Sale_Count As String = DirectCast(CType(Function(x As Response) x.Debit_Sale_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Debit_Sale_Amount As String = DirectCast(CType(Function(x As Response) x.Debit_Sale_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Debit_Credit_Count As String = DirectCast(CType(Function(x As Response) x.Debit_Credit_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Debit_Credit_Amount As String = DirectCast(CType(Function(x As Response) x.Debit_Credit_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly EMV_Pin_Sale_Count As String = DirectCast(CType(Function(x As Response) x.EMV_Pin_Sale_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly EMV_Pin_Sale_Amount As String = DirectCast(CType(Function(x As Response) x.EMV_Pin_Sale_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly EMV_Pin_Credit_Count As String = DirectCast(CType(Function(x As Response) x.EMV_Pin_Credit_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly EMV_Pin_Credit_Amount As String = DirectCast(CType(Function(x As Response) x.EMV_Pin_Credit_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Diners_Sale_Count As String = DirectCast(CType(Function(x As Response) x.Diners_Sale_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Diners_Sale_Amount As String = DirectCast(CType(Function(x As Response) x.Diners_Sale_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Diners_Credit_Count As String = DirectCast(CType(Function(x As Response) x.Diners_Credit_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Diners_Credit_Amount As String = DirectCast(CType(Function(x As Response) x.Diners_Credit_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            ''' <summary>
            ''' From CB through Other2, each property gets a constant built the same way, usable as
            ''' a key even though neither method in this class reads these.
            ''' </summary>
            Public Shared ReadOnly CB_Sale_Count As String = DirectCast(CType(Function(x As Response) x.CB_Sale_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly CB_Sale_Amount As String = DirectCast(CType(Function(x As Response) x.CB_Sale_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly CB_Credit_Count As String = DirectCast(CType(Function(x As Response) x.CB_Credit_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly CB_Credit_Amount As String = DirectCast(CType(Function(x As Response) x.CB_Credit_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly JCB_Sale_Count As String = DirectCast(CType(Function(x As Response) x.JCB_Sale_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly JCB_Sale_Amount As String = DirectCast(CType(Function(x As Response) x.JCB_Sale_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly JCB_Credit_Count As String = DirectCast(CType(Function(x As Response) x.JCB_Credit_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly JCB_Credit_Amount As String = DirectCast(CType(Function(x As Response) x.JCB_Credit_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Gift_Sale_Count As String = DirectCast(CType(Function(x As Response) x.Gift_Sale_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Gift_Sale_Amount As String = DirectCast(CType(Function(x As Response) x.Gift_Sale_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Gift_Credit_Count As String = DirectCast(CType(Function(x As Response) x.Gift_Credit_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Gift_Credit_Amount As String = DirectCast(CType(Function(x As Response) x.Gift_Credit_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Other_Sale_Count As String = DirectCast(CType(Function(x As Response) x.Other_Sale_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Other_Sale_Amount As String = DirectCast(CType(Function(x As Response) x.Other_Sale_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Other_Credit_Count As String = DirectCast(CType(Function(x As Response) x.Other_Credit_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Other_Credit_Amount As String = DirectCast(CType(Function(x As Response) x.Other_Credit_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Check_Sale_Count As String = DirectCast(CType(Function(x As Response) x.Check_Sale_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Check_Sale_Amount As String = DirectCast(CType(Function(x As Response) x.Check_Sale_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Other2_Sale_Count As String = DirectCast(CType(Function(x As Response) x.Other2_Sale_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Other2_Sale_Amount As String = DirectCast(CType(Function(x As Response) x.Other2_Sale_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Other2_Credit_Count As String = DirectCast(CType(Function(x As Response) x.Other2_Credit_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            ''' <summary>
            ''' To make a new Response property usable as a key, add a line in this same pattern: a
            ''' mistyped property name in the lambda is a compile error, while a mistyped field name
            ''' only changes the constant's own name.
            ''' </summary>
            Public Shared ReadOnly Other2_Credit_Amount As String = DirectCast(CType(Function(x As Response) x.Other2_Credit_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
        End Class
    End Class

#End Region


End Class
End Namespace
