<%@ Page Language="C#" %>
<script runat="server">
protected void Page_Load(object sender, EventArgs e)
{
	var frame = new QUARARIX.FrameControl();
	frame.CreateControl(1, true);
	Controls.Add(frame);
}
</script>
