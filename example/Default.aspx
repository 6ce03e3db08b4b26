<%@ Page Language="C#" %>
<!DOCTYPE html>
<html>
<head><title>Topics</title></head>
<body>
  <form runat="server">
    <solveza:ThumbPic ID="Sample" runat="server" ImageUrl="~/images/sample.png" Width="50" Height="40" />
    <asp:ObjectDataSource ID="TopicsSource" runat="server" TypeName="CL.Topic" SelectMethod="GetTopics" />
    <asp:GridView ID="Topics" runat="server" DataSourceID="TopicsSource" AutoGenerateColumns="false">
      <Columns>
        <asp:BoundField DataField="TopicTitle" HeaderText="Title" />
        <asp:BoundField DataField="TopicAuthorName" HeaderText="Author" />
        <asp:BoundField DataField="TopicSummary" HeaderText="Summary" />
      </Columns>
    </asp:GridView>
  </form>
</body>
</html>
