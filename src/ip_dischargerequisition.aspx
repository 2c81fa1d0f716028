<%@ Page Language="C#" AutoEventWireup="false" Inherits="IP_DischargeRequisition" %>
<!DOCTYPE html>
<html>
<head>
    <title>Discharge Requisition</title>
    <style>
        .Parent { display: flex; align-items: center; }
        .StatusItem { padding: 2px 4px; border: 1px solid #999; border-radius: 3px; background: #eee; color: #777; font-size: 11px; }
        .StatusItem.Completed { background: #2e7d32; border-color: #2e7d32; color: #fff; }
        .StatusLine { flex: 1; min-width: 4px; height: 2px; background: #ccc; }
        .StatusLine.Completed { background: #2e7d32; }
    </style>
    <script type="text/javascript">
        function ShowError(title, message) {
            var box = document.createElement('div');
            box.className = 'ErrorBox';
            box.style.cssText = 'border:1px solid #c62828;color:#c62828;padding:6px;margin:4px 0;';
            box.textContent = title + ': ' + message;
            document.body.insertBefore(box, document.body.firstChild);
        }
    </script>
</head>
<body>
    <form runat="server">
        <asp:ScriptManager runat="server" />
        <input type="hidden" id="hidvdate" runat="server" />
        <asp:UpdatePanel ID="UpdatePanel1" runat="server">
            <ContentTemplate>
                <input type="submit" id="btnLoadRequest" runat="server" value="Load" />
                <div id="DvInner" runat="server"></div>
                <div id="divSummaryContent" runat="server"></div>
            </ContentTemplate>
        </asp:UpdatePanel>
        <asp:UpdateProgress ID="UpdateProgess1" runat="server" AssociatedUpdatePanelID="UpdatePanel1">
            <ProgressTemplate>Loading...</ProgressTemplate>
        </asp:UpdateProgress>
    </form>
</body>
</html>
