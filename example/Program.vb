''' <summary>
''' Stores two bookings in the typed dataset, saves them as XML with the schema to the temp folder,
''' loads them into a new dataset, and prints each row plus the Pay_price total.
''' </summary>
Module Program
    Sub Main()
        Dim bookings As New DataSet4()
        bookings.DataTable1.AddDataTable1Row("B1", 2.5, 3, "P1", "2026-12-01", 300)
        bookings.DataTable1.AddDataTable1Row("B2", 1.25, 1, "P2", Nothing, 150) ' Pay_date left empty

        Dim file = IO.Path.Combine(IO.Path.GetTempPath(), "bookings.xml")
        bookings.WriteXml(file, XmlWriteMode.WriteSchema)
        Dim loaded As New DataSet4()
        loaded.ReadXml(file)

        Dim sum = 0
        For Each booking As DataSet4.DataTable1Row In loaded.DataTable1
            Console.WriteLine("Book_ID={0} Book_Dservice={1} Total1={2} Pay_ID={3} Pay_date={4} Pay_price={5}",
                              booking.Book_ID, booking.Book_Dservice, booking.Total1, booking.Pay_ID,
                              If(booking.IsPay_dateNull(), "(empty)", booking.Pay_date), booking.Pay_price)
            sum += booking.Pay_price
        Next
        Console.WriteLine("Sum of Pay_price: {0}", sum)
    End Sub
End Module
