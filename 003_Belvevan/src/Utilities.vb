Imports Microsoft.AspNetCore.Components.Forms
Imports System.Text.Json
Imports System.Text.Json.Serialization
Public Class Utilities
    Public Class MentionParser
        ''' <summary>
        ''' Returns the distinct user IDs from data-user-id on anchors whose class contains
        ''' dinaupmention. Guid.Empty never appears in the result.
        ''' </summary>
        Public Shared Function GetAllMentions(html As String) As List(Of Guid)
            ' A failing statement is skipped instead of raising to the caller.
            On Error Resume Next
            ' VB string equality treats Nothing as "", so Nothing also returns an empty list.
            If html = "" Then
                Return New List(Of Guid)
            End If

            ' Texts under 32 characters return an empty list without parsing.
            If html.Length < 32 Then
                Return New List(Of Guid)
            End If

            ' This is a case-sensitive substring check. It skips the HTML parse for comments that
            ' cannot match the XPath below.
            If Not html.Contains("dinaupmention") Then
                Return New List(Of Guid)
            End If
            Dim mentionedUserIds = New HashSet(Of Guid)()
            Dim doc = New HtmlAgilityPack.HtmlDocument()
            doc.LoadHtml(html)
            ' contains() matches any class value that holds the text, such as "x-dinaupmention-y".
            ' SelectNodes returns Nothing, not an empty list, when nothing matches.
            Dim mentionNodes = doc.DocumentNode.SelectNodes("//a[contains(@class, 'dinaupmention')]")

            If Not (mentionNodes Is Nothing) Then
                For Each node As HtmlAgilityPack.HtmlNode In mentionNodes
                    Dim mentionedUserId = node.GetAttributeValue("data-user-id", "")
                    If Not String.IsNullOrEmpty(mentionedUserId) Then
                        ' The HashSet collapses repeated mentions of one user, and the list order
                        ' need not follow the document.
                        mentionedUserIds.Add(mentionedUserId.toGUID)
                    End If
                Next
            End If
            mentionedUserIds.Remove(Guid.Empty)
            Return mentionedUserIds.ToList()
        End Function
    End Class
    Public Class Pricing
        ''' <summary>
        ''' Per-line result. It holds unit prices and the per-unit fixed discount with and without
        ''' VAT. Subtotal is the line amount without VAT and Total is the line amount with VAT, both
        ''' after discounts.
        ''' </summary>
        Public Structure CalculatedPrice
            Public PriceWithTax As Decimal
            Public PriceWithoutTax As Decimal
            Public FixedDiscountWithTax As Decimal
            Public FixedDiscountWithoutTax As Decimal
            Public Subtotal As Decimal
            Public Total As Decimal
            Public Quantity As Decimal

        End Structure
        'SISTEMA DE FUNCIONES PARA CALCULAR DESCUENTOS E IVA EN LINEAS DOCUMENTOS SERVICIO DE FORMA CENTRALIZADA
        Public Shared Function ApplyDiscounts(price As Decimal, fixedDiscount As Decimal, percentDiscount As Decimal) As Decimal
            ' Price and fixed discount are rounded to 2 decimals, halves away from zero. Example:
            ' price 10.005 → 10.01, 15% → 8.5085 → 8.51, fixed 1.234 → 1.23, result 7.28.
            If fixedDiscount <> 0 Then
                fixedDiscount = Math.Round(fixedDiscount, 2, MidpointRounding.AwayFromZero)
            End If
            If price <> 0 Then
                price = Math.Round(price, 2, MidpointRounding.AwayFromZero)
            End If
            Dim value As Decimal = price
            ' The percent is applied before the fixed discount, with rounding after each step.
            ' There is no floor, so a fixed discount above the price gives a negative value.
            If percentDiscount <> 0 Then
                value = Math.Round(value * (1 - (percentDiscount / 100)), 2, MidpointRounding.AwayFromZero)
            End If

            value -= Math.Round(fixedDiscount, 2, MidpointRounding.AwayFromZero)

            Return value

        End Function

        ''' <summary>
        ''' fixedDiscount is per unit and is multiplied by quantity below. percentDiscount and
        ''' taxPercent are percentages, so 21 means 21%. quantity is not rounded.
        ''' </summary>
        Public Shared Function CalculatePrice(quantity As Decimal, unitPrice As Decimal, fixedDiscount As Decimal, percentDiscount As Decimal, hasTaxesIncluded As Boolean, taxPercent As Decimal) As CalculatedPrice
            If fixedDiscount <> 0 Then
                fixedDiscount = Math.Round(fixedDiscount, 2, MidpointRounding.AwayFromZero)
            End If
            If unitPrice <> 0 Then
                unitPrice = Math.Round(unitPrice, 2, MidpointRounding.AwayFromZero)
            End If
            '' PRECIOS
            ' Validar que el IVA no sea negativo para evitar cálculos erróneos
            If taxPercent < 0 Then taxPercent = 0

            ' Declaración de variables
            Dim result As CalculatedPrice = New CalculatedPrice()
            Dim taxDivisor As Decimal
            Dim taxAmount As Decimal
            Dim taxRateDecimal As Decimal

            ' Asignación de cantidad
            result.Quantity = quantity

            ' Holds the percentage itself, not a fraction, so each use divides by 100.
            taxRateDecimal = taxPercent
            ' Example: 21% gives 1.21.
            taxDivisor = 1 + (taxRateDecimal / 100)

            ' Determinar el precio base y con impuestos en función de la bandera hasTaxesIncluded
            If hasTaxesIncluded = True Then
                ' Si el precio ya incluye IVA
                result.PriceWithTax = unitPrice ' Precio con IVA es igual al unitPrice

                ' Inicializar el precio base igual al precio con impuestos
                result.PriceWithoutTax = unitPrice

                ' Verificar que el precio con IVA no sea 0 y que se pueda calcular la base
                If unitPrice <> 0 And taxPercent <> 0 Then
                    ' Si el taxPercent es 0, no se puede calcular PriceWithoutTax (el precio sin IVA)
                    ' En este caso, el PriceWithTax será solo el unitPrice
                    result.PriceWithoutTax = Math.Round(unitPrice / taxDivisor, 2, MidpointRounding.AwayFromZero)

                End If
            Else
                ' Si el precio es neto (sin IVA)
                result.PriceWithoutTax = unitPrice ' Precio sin IVA es igual al unitPrice

                ' Inicializar el precio con impuestos igual al precio sin impuestos
                result.PriceWithTax = unitPrice

                ' Verificar que el precio no sea 0, y que el taxPercent sea válido para calcular con IVA
                If unitPrice <> 0 And taxPercent <> 0 Then
                    ' Cálculo del IVA sobre el unitPrice usando la tasa de impuesto
                    Dim taxAmountFromPrice As Decimal = unitPrice * (taxRateDecimal / 100)

                    ' Sumar el valor del impuesto al precio sin IVA para obtener el precio con IVA
                    result.PriceWithTax = unitPrice + taxAmountFromPrice

                    ' Redondeo final
                    result.PriceWithTax = Math.Round(result.PriceWithTax, 2, MidpointRounding.AwayFromZero)
                End If
            End If

            ' Descuentos fijos
            ' Si el TaxPercent es 0, los descuentos fijos se aplican directamente sin ajuste por IVA
            If taxRateDecimal = 0 Then
                result.FixedDiscountWithoutTax = fixedDiscount
                result.FixedDiscountWithTax = fixedDiscount ' Sin IVA, son iguales
            ElseIf hasTaxesIncluded = True Then
                result.FixedDiscountWithTax = fixedDiscount
                ' Converts the gross discount to net, for example 1.21 / 1.21 = 1.00.
                result.FixedDiscountWithoutTax = Math.Round(fixedDiscount / taxDivisor, 2, MidpointRounding.AwayFromZero)
            Else
                ' Si los descuentos no incluyen IVA
                ' Se asume que los descuentos fijos no necesitan el ajuste de impuestos
                result.FixedDiscountWithoutTax = fixedDiscount
                ' Example: 1.00 at 21% gives 1.21. The totals below read fixedDiscount, not these
                ' fields.
                Dim discountTax As Decimal = fixedDiscount * (taxRateDecimal / 100)
                result.FixedDiscountWithTax = Math.Round(fixedDiscount + discountTax, 2, MidpointRounding.AwayFromZero)
            End If

            If hasTaxesIncluded = True Then
                ' Here the running amount includes VAT, because unitPrice does. It is only rounded
                ' after the discounts.
                Dim subtotalConIva As Decimal = unitPrice * quantity

                ' AplicApModificado aquí para incluir la resta de Descuento Fijo
                If percentDiscount <> 0 Then
                    ' This subtracts the rounded discount amount, while the net branch rounds the
                    ' discounted amount. The two branches round at different points.
                    subtotalConIva = subtotalConIva - Math.Round(subtotalConIva * (percentDiscount / 100), 2, MidpointRounding.AwayFromZero)
                End If
                If fixedDiscount <> 0 Then
                    ' fixedDiscount is taken as a gross amount per unit here.
                    subtotalConIva = subtotalConIva - Math.Round(fixedDiscount * quantity, 2, MidpointRounding.AwayFromZero)
                End If
                ' Example: qty 3, 12.10, 10%, fixed 1.00, 21%: 36.30 − 3.63 − 3.00 = 29.67 is the
                ' Total, and 29.67 / 1.21 = 24.52 is the Subtotal.
                subtotalConIva = Math.Round(subtotalConIva, 2, MidpointRounding.AwayFromZero)
                ' Calcular el subtotal sin IVA (si hasTaxesIncluded es True)
                result.Subtotal = Math.Round(subtotalConIva / taxDivisor, 2, MidpointRounding.AwayFromZero)

                ' Total con impuestos (ya incluye IVA)
                result.Total = subtotalConIva ' El total es el subtotal con IVA ya calculado
            Else
                ' Calcular el subtotal con impuestos sumando el impuesto si corresponde
                Dim subtotalSinIva As Decimal = Math.Round(unitPrice * quantity, 2, MidpointRounding.AwayFromZero)
                ' AplicApModificado aquí para incluir la resta de Descuento Fijo
                If percentDiscount <> 0 Then
                    ' Example: qty 3, 10.00, 10%, fixed 1.00, 21%: 30.00 → 27.00 → 24.00 is the
                    ' Subtotal, and 24.00 × 1.21 = 29.04 is the Total.
                    subtotalSinIva = Math.Round(subtotalSinIva * (1 - (percentDiscount / 100)), 2, MidpointRounding.AwayFromZero)
                End If

                ' Applied even when zero and with no floor, so a large discount makes Subtotal
                ' negative. A negative Subtotal still gets VAT added.
                subtotalSinIva = subtotalSinIva - Math.Round(fixedDiscount * quantity, 2, MidpointRounding.AwayFromZero)
                result.Subtotal = subtotalSinIva
                ' Solo aplicamos impuestos si la tasa de impuestos no es cero
                If taxRateDecimal > 0 AndAlso subtotalSinIva <> 0 Then
                    taxAmount = subtotalSinIva * (taxRateDecimal / 100)
                    ' VAT is computed on the discounted line amount and rounded once with it, not
                    ' per unit.
                    result.Total = Math.Round(subtotalSinIva + taxAmount, 2, MidpointRounding.AwayFromZero)
                Else
                    ' Si no aplica IVA, el subtotal sigue siendo igual al total sin impuestos
                    result.Total = subtotalSinIva
                End If
            End If


            Return result

        End Function

    End Class

End Class
