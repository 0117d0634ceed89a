''' <summary>
''' Rows the tests make in the site's database, each under codes of its own, and the page's
''' addresses for them. Bookings are made on Day.
''' </summary>
Public Module Data
    Private ReadOnly Numbers As New Random
    Public ReadOnly Day As Date = Date.Today
    Public ReadOnly DayText As String = Day.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)

    ''' <summary>Runs the SQL with values as @p0, @p1, ... and returns the first value it reads.</summary>
    Public Function Sql(ByVal text As String, ByVal ParamArray values() As Object) As Object
        Using connection As New Npgsql.NpgsqlConnection("Host=127.0.0.1;Port=5432;Database=cas;Username=cas;Password=cas"), command As New Npgsql.NpgsqlCommand(text, connection)
            For i As Integer = 0 To values.Length - 1
                command.Parameters.AddWithValue("p" & i, If(values(i), DBNull.Value))
            Next
            connection.Open()
            Return command.ExecuteScalar()
        End Using
    End Function

    Public Function NewCode(ByVal prefix As String) As String
        SyncLock Numbers
            Return prefix & Numbers.Next(100000, 999999)
        End SyncLock
    End Function

    Public Function Hospital(ByVal chargeStatus As String) As String
        Dim code = NewCode("H")
        Sql("INSERT INTO hospital VALUES (@p0, 'Test Hospital', @p1, 1)", code, chargeStatus)
        Return code
    End Function

    ''' <summary>
    ''' A machine of a type of its own with procedures code & "A" and code & "B", working in the
    ''' hospital on each schedule "HH:mm-HH:mm/slot minutes[/break from-to]".
    ''' </summary>
    Public Function Machine(ByVal hoCode As String, ByVal ParamArray schedules() As String) As String
        Dim code = NewCode("M")
        Sql("INSERT INTO equipment_type VALUES (@p0, 'Type ' || @p0); INSERT INTO equipment VALUES (@p0, 'TEST SCANNER ' || @p0, @p0, 'R');" &
            "INSERT INTO rad_procedure VALUES (@p0 || 'A', 'Scan A'), (@p0 || 'B', 'Scan B'); INSERT INTO equipment_procedure VALUES (@p0, @p0 || 'A'), (@p0, @p0 || 'B')", code)
        For Each schedule In schedules
            Dim parts = schedule.Split("/"c), span = parts(0).Split("-"c), pause = If(parts.Length > 2, parts(2), "-").Split("-"c)
            Sql("INSERT INTO machine_schedule (eq_code, ho_code, from_time, to_time, slot_minutes, break_start, break_end) VALUES (@p0, @p1, @p2::time, @p3::time, @p4, NULLIF(@p5, '')::time, NULLIF(@p6, '')::time)",
                code, hoCode, span(0), span(1), CInt(parts(1)), pause(0), pause(1))
        Next
        Return code
    End Function

    ''' <summary>A booking on Day from and to "HH:mm", for patient ptNo ("" for none); returns its serial.</summary>
    Public Function Booking(ByVal eqCode As String, ByVal fromTime As String, ByVal toTime As String, Optional ByVal ptNo As String = "", Optional ByVal cancelled As String = "N") As Integer
        Return CInt(Sql("INSERT INTO booking (eq_code, et_code, book_date, from_time, to_time, pt_no, sacode, salutation, pt_name, gender, dob, day_age, month_age, year_age, mobile, pd_code, ho_code, cancelled) " &
            "VALUES (@p0, @p0, @p1, @p1::date + @p2::time, @p1::date + @p3::time, @p4, '1', 'Mr.', 'Booked Patient', 'M', '1990-01-01', 0, 0, 0, '0500000000', @p0 || 'A', 'H1', @p5) RETURNING bk_slno",
            eqCode, Day, fromTime, toTime, ptNo, cancelled))
    End Function

    Public Sub Blocking(ByVal eqCode As String, ByVal fromTime As String, ByVal toTime As String, ByVal cancelled As String)
        Sql("INSERT INTO slot_blocking (eq_code, block_date, from_time, to_time, cancelled) VALUES (@p0, @p1, @p2::time, @p3::time, @p4)", eqCode, Day, fromTime, toTime, cancelled)
    End Sub

    Public Function Title(ByVal active As String) As String
        Dim code = NewCode("S")
        Sql("INSERT INTO salutation VALUES (@p0, 'T' || @p0, @p1)", code, active)
        Return code
    End Function

    ''' <summary>
    ''' Patient "P" and six digits, named name, of type "K" & number ("Kind " & number), female,
    ''' born 14/05/1980, mobile "05" and the digits, email "mail" and the digits "@test.io".
    ''' </summary>
    Public Function Patient(ByVal name As String) As String
        Dim number = NewCode("P")
        Sql("INSERT INTO patient_type VALUES ('K' || @p0, 'Kind ' || @p0); INSERT INTO patient (ptno, sacode, ptfullname, ptgender, ptdob, ptmobile, ptemail, ptaddress1, ptaddress3, ptaddress4, ptnationality, ptcode) " &
            "VALUES (@p0, '1', @p1, 'F', '1980-05-14', '05' || substr(@p0, 2), 'mail' || substr(@p0, 2) || '@test.io', 'A Street', 'C Town', 'D Land', 'Nat' || @p0, 'K' || @p0)", number, name)
        Return number
    End Function

    Public Function PageUrl(ByVal eqCode As String, ByVal time As String, Optional ByVal more As String = "&AE=A") As String
        Return "/src/NewAppointment.aspx?Ecode=" & eqCode & "&Date=" & DayText & "&Time=" & time & more
    End Function
End Module
