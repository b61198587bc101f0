/*
 * Checks that the quotes and order messages survive a trip through protobuf bytes (ToByteArray and
 * Parser.ParseFrom) and through JSON (ToString and JsonParser.Default). It also checks that the
 * file descriptor agrees with the message classes. The messages are filled with non-default values
 * in most fields, including nested and repeated ones, negative numbers and values wider than 32
 * bits. With those values, a wrong field number or type shows up as a failed equality.
 */
using System;
using System.Linq;
using Google.Protobuf;
using Quanolor.ApiNext.Dist.GRPCProto;
using Xunit;

namespace QuanolorApiNextDistGRPCProto.Tests {

  public class MessageTests {

    [Fact]
    public void QuotesMessagesRoundTripThroughBytesAndJson() {
      var request = new QuotesRequest { Command = QuotesRequestCommandEnum.Streaming };
      // Non-default enum values on the ticket, so each enum field is actually written.
      var ticket = new QuotesTicket { Symbol = "7203", Exchange = ExchangeEnum.Tosho, ElementGroup = ElementGroupEnum.Increase };
      ticket.ElementIdList.Add(new[] { ElementIdEnum.Price, ElementIdEnum.Ask1, ElementIdEnum.BidSize10 });
      request.QuotesTickets.Add(ticket);
      var response = new QuotesResponse { ResponseType = ResponseTypeEnum.DisconnectBefore, DisconnectReason = DisconnectReasonEnum.TokenAuthExpired, NumberOfQuotes = 2 };
      // StartTick 123456789012 is above the 32-bit range of about 2.1 × 10^9, so the round trip
      // checks 64-bit encoding.
      response.ElementDataList.Add(new QuotesElementData { ElementSymbolType = ElementSymbolTypeEnum.Index, Symbol = "101", Exchange = ExchangeEnum.Indices, ElementId = ElementIdEnum.PriceTime, Value = "2024-01-04T09:00:00", StartTick = 123456789012 });
      // This element leaves its symbol type and exchange at their defaults and uses a negative
      // decimal string as its value.
      response.ElementDataList.Add(new QuotesElementData { Symbol = "7203", ElementId = ElementIdEnum.LastLowPrice, Value = "-1.5" });

      // The element id list goes out packed: tag 34, length 3, ids 4, 43, 67.
      byte[] ticketBytes = ticket.ToByteArray();
      // Only the last five bytes are compared, so the check holds whatever the other fields encode
      // to, as long as the id list is written last.
      Assert.Equal(new byte[] { 34, 3, 4, 43, 67 }, ticketBytes.Skip(ticketBytes.Length - 5).ToArray());

      // Assert.Equal compares through the messages' own Equals, so every field has to come back
      // intact.
      Assert.Equal(request, QuotesRequest.Parser.ParseFrom(request.ToByteArray()));
      Assert.Equal(response, QuotesResponse.Parser.ParseFrom(response.ToByteArray()));

      // ToString is the descriptor's JSON; parsing it back through the descriptor gives the same message.
      string json = response.ToString();
      // Enum values appear in the JSON under their proto names in upper snake case.
      Assert.Contains("\"elementId\": \"PRICE_TIME\"", json);
      Assert.Contains("\"disconnectReason\": \"TOKEN_AUTH_EXPIRED\"", json);
      Assert.Equal(response, JsonParser.Default.Parse<QuotesResponse>(json));
      Assert.Equal(request, JsonParser.Default.Parse<QuotesRequest>(request.ToString()));
    }

    [Fact]
    public void OrderMessagesRoundTripThroughBytesAndJson() {
      // 1234.5, 55, 2.5 and the other float values are exact binary fractions, so float equality
      // after the round trip is exact.
      var detail = new OrderDetailInfo { OrderDetailId = "D1", RecType = 4, Price = 1234.5f, Qty = 100, Commission = 55f, SeqNum = 7 };
      // BingoTime is a large 64-bit value, in the same way as RecvTime on the order.
      var trigger = new TriggerInfo { TriggerId = "T1", Type = 2, RecType = "R", State = 1, BingoTime = 638400000000000000 };
      trigger.TriggerDetails.Add(new TriggerDetailInfo { TriggerDetailId = "TD1", GroupId = 3, Sign = ">=", SrcValue = 1.25f, DstValue2 = 9f });
      detail.Triggers.Add(trigger);
      var order = new OrderInfo { OrderId = "O1", Account = "A", RecvTime = 638400000000000001, Symbol = "9433", SecutiryType = 1, OrdType = 3, CumValue = 2.5f, IsAdjustedPrice = true, UpdSeqNum = 30 };
      order.OrderDetails.Add(detail);
      // Expenses is negative, which checks signed encoding.
      var position = new PositionInfo { PositionId = "P1", Symbol = "9433", Price = 4000.25f, Commission = 1f, Expenses = -3, ExpireDay = 20250101 };
      position.OrderClosingList.Add(new OrderClosingInfo { OrderId = "O2", InitQty = 100, Qty = 50 });
      position.OrderClosedList.Add(new OrderClosedInfo { OrderId = "O3", Qty = 50, Price = 4010f, ExecutionId = "E1", CommissionTax = 0.5f });
      var response = new OrderNotifyResponse { ResponseType = ResponseTypeEnum.Execution, Order = order };
      response.PositionInfoList.Add(position);
      var request = new OrderNotifyRequest { NotifyOrderStatusChanged = true, NotifyPositionStatusChanged = true };
      request.CommodityTypes.Add(OrderCommodityTypeEnum.UnknownCommodityType);
      var execution = new ExecutionInfo { ExecutionId = "E1", OrderId = "O1", AccountType = "4", Price = 10.5f, CommissionTax = 2f, SeqNum = 17 };

      Assert.Equal(response, OrderNotifyResponse.Parser.ParseFrom(response.ToByteArray()));
      Assert.Equal(request, OrderNotifyRequest.Parser.ParseFrom(request.ToByteArray()));
      Assert.Equal(execution, ExecutionInfo.Parser.ParseFrom(execution.ToByteArray()));

      // The order messages' JSON names keep their capitalised form, unlike the quotes messages'
      // lower camel case, so this pins the descriptor's JSON names for these messages.
      Assert.Contains("\"Triggers\": [ { \"TriggerId\": \"T1\"", response.ToString());
      Assert.Equal(response, JsonParser.Default.Parse<OrderNotifyResponse>(response.ToString()));
      Assert.Equal(request, JsonParser.Default.Parse<OrderNotifyRequest>(request.ToString()));
      Assert.Equal(execution, JsonParser.Default.Parse<ExecutionInfo>(execution.ToString()));
    }

    // The message classes are written by hand; the descriptor comes from the .proto. Each class must
    // sit at the index it reads, and each field number in the .proto must be the class's own.
    [Fact]
    public void DescriptorMatchesTheMessageClasses() {
      // MessageTypes lists the file's top-level messages; nested types are not visited.
      foreach (var message in QuanolorApiNextDistGRPCProtoReflection.Descriptor.MessageTypes) {
        var type = message.ClrType;
        // Assert.Same fails when a class's static Descriptor reads a different message of the
        // file.
        Assert.Same(message, type.GetProperty("Descriptor").GetValue(null));
        foreach (var field in message.Fields.InFieldNumberOrder()) {
          // Looks up the constant named after each field's property with "FieldNumber" appended.
          var constant = type.GetField(field.PropertyName + "FieldNumber");
          // Fails with the class and property name when the constant is missing, before the value
          // is compared.
          Assert.True(constant != null, type.Name + "." + field.PropertyName);
          Assert.Equal(field.FieldNumber, (int) constant.GetValue(null));
        }
      }
    }
  }
}
