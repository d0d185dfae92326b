Imports ModbusProtocol

Partial Public Class ChannelClass
    ''' <summary>A read per parameter of the menu, or (_ALL) of the model, or at the addresses; Tag = the Parameter.</summary>
    Private Sub readParameters(item As QueueItem, Optional addresses As Integer() = Nothing)
        ' PARAMETER_READ filters by the item's menu code; every other type that reaches here
        ' passes -1 instead.
        Dim parameters = Model.selectParametri(item.IdModello, If(item.Type = QueueItem.ITEM_TYPE.PARAMETER_READ, item.ParameterMenuCode, -1), item.Culture)
        ' Keeps the parameters in the order of the given addresses; an address with no parameter
        ' makes First throw, which execute catches and logs, so nothing is sent.
        If addresses IsNot Nothing Then parameters = addresses.Select(Function(a) parameters.First(Function(p) p.Indirizzo = a)).ToList()
        Dim messages As New List(Of Message)
        For Each parameter In parameters
            messages.AddRange(readRegisters(parameter.Indirizzo, parameter.NumeroRegistri))
            messages.Last.Format = parameter.Formato
            messages.Last.ScaleFactor = parameter.Scala
            ' The Parameter rides on its message so that the answer can be written back to it
            ' after send.
            messages.Last.Tag = parameter
        Next
        send(item, messages)
        ' Messages without a decoded Value (timeout or error) leave the parameter's Valore as it
        ' was.
        For Each message In messages.Where(Function(m) m.Value IsNot Nothing)
            message.Tag.Valore = Math.Round(message.Value.Value, message.Tag.Precisione)
        Next
    End Sub

    ''' <summary>The editable values of Parameters or (_ALL) of ParametersAll, high word first.</summary>
    Private Sub writeParameters(item As QueueItem)
        Dim parameters As IEnumerable(Of Parameter) = item.Parameters
        If item.Type = QueueItem.ITEM_TYPE.PARAMETER_WRITE_ALL Then parameters = item.ParametersAll.Values.Cast(Of IEnumerable(Of Parameter)).SelectMany(Function(p) p)
        Dim messages As New List(Of Message)
        For Each parameter In parameters.Where(Function(p) p.IsEditable AndAlso p.Valore IsNot Nothing)
            ' The value is scaled, then rounded: Valore 12.5 with Scala 10 gives raw 125.
            Dim raw = CLng(Math.Round(parameter.Valore.Value * parameter.Scala))
            ' Two registers carry the high word first: raw 70000 gives {1, 4464}; one register
            ' keeps only the low 16 bits, so -1 becomes 65535.
            messages.AddRange(writeRegisters(parameter.Indirizzo, If(parameter.NumeroRegistri = 2, {CInt((raw >> 16) And &HFFFF), CInt(raw And &HFFFF)}, {CInt(raw And &HFFFF)})))
        Next
        send(item, messages)
    End Sub
End Class
