Partial Public Class StackMachine

    ''' <summary>
    ''' Nested in StackMachine so the tests can reach its private value classes.
    ''' </summary>
    Public Class Tests

        <Fact>
        Public Sub UInt64SlotConvertsLoadsAndStoresBack()
            Dim slot As New UInt64Accessor()
            slot.SetValue(ULong.MaxValue)
            Assert.Equal(CUShort(&HFFFF), slot.AsUInt16())
            Assert.Equal(ULong.MaxValue, slot.AsUInt64())
            ' The same bits as signed give -1.
            Assert.Equal(-1L, slot.AsInt64())

            Dim loaded As StackValue = slot.ToStackType()
            Assert.IsType(Of LongValue)(loaded)
            Assert.Equal(-1L, loaded.GetValue())

            Dim stored As New UInt64Accessor()
            ' The LongValue is read through the base AsUInt64, so -1 reinterprets back to
            ' ULong.MaxValue.
            stored.SetValue(loaded)
            Assert.Equal(ULong.MaxValue, stored.GetValue())
        End Sub

        <Fact>
        Public Sub UInt16SlotConvertsLoadsAndStoresBack()
            Dim slot As New UInt16Accessor()
            ' &HFFFF is an Integer, 65535, which fits the range Convert.ToUInt16 accepts.
            slot.SetValue(&HFFFF)
            Assert.Equal(ChrW(&HFFFF), slot.AsChar())

            Dim loaded As StackValue = slot.ToStackType()
            Assert.IsType(Of IntValue)(loaded)
            ' Loading zero-extends, so the value stays 65535 rather than -1.
            Assert.Equal(65535, loaded.GetValue())

            Dim stored As New UInt16Accessor()
            ' The stack value path masks the low 16 bits instead of throwing, so 0x12345 keeps
            ' 0x2345.
            stored.SetValue(New IntValue(&H12345))
            Assert.Equal(CUShort(&H2345), stored.GetValue())

            ' Single goes through FloatValue converting GetValue, and ULong goes through
            ' UInt64Accessor reading AsUInt64.
            Assert.Equal(65535.0F, slot.CreateAccessor(GetType(Single)).GetValue())
            Assert.Equal(65535UL, slot.CreateAccessor(GetType(ULong)).GetValue())
        End Sub

        <Fact>
        Public Sub ReadsAtEachWidthSignExtendTheLowBits()
            Dim wide As New UInt64Accessor()
            wide.SetValue(&H123456789ABCDEFUL)
            Dim narrow As New UInt16Accessor()
            ' Both slots share the low 16 bits 0xCDEF, so byte, sbyte and short reads must agree.
            narrow.SetValue(&HCDEF)
            For Each slot As StackValue In {wide, narrow}
                Assert.Equal(CByte(&HEF), slot.AsByte())
                Assert.Equal(CSByte(-17), slot.ToSByte())
                ' 0xCDEF Xor 0x8000 = 0x4DEF, and 0x4DEF - 0x8000 = -12817.
                Assert.Equal(CShort(-12817), slot.ToInt16())
            Next
            Assert.Equal(&H89ABCDEFUI, wide.AsUInt32())
            Assert.Equal(-1985229329, wide.AsInt32())
            ' The 16-bit slot zero-extends, giving 52719.
            Assert.Equal(&HCDEF, narrow.AsInt32())

            ' The stack form reads through StackValue's own conversions.
            Dim stack As StackValue = wide.ToStackType()
            Assert.Equal(CSByte(-17), stack.ToSByte())
            Assert.Equal(CShort(-12817), stack.ToInt16())
            Assert.Equal(-1985229329, stack.AsInt32())
            Assert.Equal(ChrW(&HCDEF), stack.AsChar())
        End Sub

        <Fact>
        Public Sub FloatTargetsTakeTheNumberWhereLongTakesTheBits()
            Dim slot As New UInt64Accessor()
            ' With 2^63 stored, Double and Single get the number, Long gets the bits as
            ' Long.MinValue, and Integer gets the low 32 bits, which are 0.
            slot.SetValue(&H8000000000000000UL)
            Assert.Equal(9.2233720368547758E+18, slot.CreateAccessor(GetType(Double)).GetValue())
            Assert.Equal(9.223372E+18F, slot.CreateAccessor(GetType(Single)).GetValue())
            Assert.Equal(Long.MinValue, slot.CreateAccessor(GetType(Long)).GetValue())
            Assert.Equal(0, slot.CreateAccessor(GetType(Integer)).GetValue())
        End Sub

        <Fact>
        Public Sub ValuesThatDoNotFitThrow()
            ' Raw values go through Convert, which throws OverflowException when they don't fit.
            ' String is not in the CreateAccessor chain.
            Assert.Throws(Of OverflowException)(Sub() Call New UInt64Accessor().SetValue(-5))
            Assert.Throws(Of OverflowException)(Sub() Call New UInt16Accessor().SetValue(70000))
            Assert.Throws(Of NotSupportedException)(Sub() Call New UInt64Accessor().CreateAccessor(GetType(String)))
        End Sub

        <Fact>
        Public Sub ListGrowsInsertsFindsAndPops()
            Dim list As New GenericList(Of String)()
            For Each item As String In {"a", "b", "c", "d", "e"}
                list.Add(item)
            Next
            ' Inserting at the current count is expected to append, so "z" ends last.
            list.Insert(1, "x")
            list.Insert(list.GetCount(), "z")
            Assert.Equal(7, list.GetCount())
            Assert.Equal({"a", "x", "b", "c", "d", "e", "z"}, Enumerable.Range(0, 7).Select(Function(i) list(i)))
            Assert.Equal(2, list.IndexOf("b"))
            Assert.Equal(-1, list.IndexOf("q"))
            list(0) = "A"
            Assert.Equal("A", list(0))
            ' Peek is expected to return the last item without removing it. Pop is expected to
            ' remove it and return it.
            Assert.Equal("z", list.Peek())
            Assert.Equal("z", list.Pop())
            Assert.Equal("e", list.Peek())
            Assert.Equal(6, list.GetCount())
            list.Clear()
            Assert.Equal(0, list.GetCount())
            Assert.Equal(-1, list.IndexOf("A"))
        End Sub

        <Fact>
        Public Sub ListRejectsIndexesOutsideTheCount()
            Dim list As New GenericList(Of String)()
            ' An empty list is expected to throw IndexOutOfRangeException rather than return
            ' Nothing.
            Assert.Throws(Of IndexOutOfRangeException)(Function() list.Pop())
            Assert.Throws(Of IndexOutOfRangeException)(Function() list.Peek())
            list.Add("a")
            ' An index equal to the count is expected to be rejected for both reading and writing.
            Assert.Throws(Of IndexOutOfRangeException)(Function() list(1))
            Assert.Throws(Of IndexOutOfRangeException)(Sub() list(1) = "b")
            ' Capacity is 4 here, so only the count bounds the insert.
            Assert.Throws(Of IndexOutOfRangeException)(Sub() list.Insert(3, "y"))
            ' The rejected insert is expected to leave the count unchanged.
            Assert.Equal(1, list.GetCount())
        End Sub

    End Class

End Class
