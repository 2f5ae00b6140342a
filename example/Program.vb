Imports TeltaDex.Library.Brand
Imports TeltaDex.Library.Category
Imports TeltaDex.Library.Order
Imports TeltaDex.Library.Product

''' <summary>
''' Does the shop's part against the database in App.config: a category, a brand and two products,
''' an order for both, then prints the order, its lines and the category's product list.
''' </summary>
Module Program

    ''' <summary>
    ''' Each step feeds the next: the category and brand IDs go into the products, each product's
    ''' new ID into its order line, and the order ID into the reads that print the order.
    ''' </summary>
    Sub Main()
        Dim categoryID As Integer = New CategoryController().AddCategory(New CategoryInfo With {.CategoryName = "Tea", .CategoryFatherID = -1, .IsValid = True})
        Dim brandID As Integer = New BrandController().AddBrand(New BrandInfo With {.Brand = "Leafy", .IsValid = True})
        Dim products As New List(Of ProductInfo) From {
            New ProductInfo With {.ProductName = "Green tea", .CategoryID = categoryID, .ManufacturerID = brandID, .Price = 4.5D, .IsValid = True},
            New ProductInfo With {.ProductName = "Teapot", .CategoryID = categoryID, .ManufacturerID = brandID, .Price = 20D, .IsValid = True}}
        Dim lines As New List(Of OrderDetailInfo)
        For Each product As ProductInfo In products
            ' AddProduct's returned ID is written back into the product before the next line
            ' copies it, and that line's UnitCost is the product's Price at this point.
            product.ProductID = ProductController.AddProduct(product)
            lines.Add(New OrderDetailInfo With {.ProductID = product.ProductID, .Quantity = 2, .UnitCost = product.Price})
        Next
        ' With two of each product, 2 × 4.50 + 2 × 20 = 49, so the order below gets TotalFee 54
        ' once the shipping fee of 5 is added.
        Dim subtotal As Decimal = lines.Sum(Function(l) l.Quantity * l.UnitCost)
        Dim order As New OrderInfo With {.UserName = "example", .ProductSubtotalFee = subtotal, .ShippingFee = 5D, .TotalFee = subtotal + 5D,
            .PaymentMethodID = "0", .OrderDate = Now, .ShipName = "Example customer", .ShipCity = "Hangzhou"}
        Dim orderID As Integer = OrderController.CreateOrder(order, lines)

        Dim placed As OrderInfo = OrderController.GetOrder(orderID)
        ' OrderNumber and OrderStatus were not set on the order that was sent, so these show only
        ' what GetOrder reads back.
        Console.WriteLine("Order {0} ({1}) for {2}: status {3}, total {4}", placed.OrderID, placed.OrderNumber, placed.ShipName, placed.OrderStatus, placed.TotalFee)
        For Each line As OrderDetailInfo In OrderController.GetOrderDetailList(orderID)
            Console.WriteLine("  line {0}: {1} x {2} at {3}", line.OrderDetailID, line.Quantity, line.ProductName, line.UnitCost)
        Next
        ' total is only printed after GetProductList runs, and its value is whatever that call
        ' leaves in it.
        Dim total As Integer
        Console.WriteLine("Products in category {0}:", categoryID)
        For Each product As ProductInfo In ProductController.GetProductList(10, 1, total, categoryID)
            Console.WriteLine("  {0} {1} {2}", product.ProductID, product.ProductName, product.Price)
        Next
        Console.WriteLine("{0} products", total)
    End Sub

End Module
