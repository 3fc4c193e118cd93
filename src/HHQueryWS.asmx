<%@ WebService Language="VB" Class="TicketRangeAllocation" %>
