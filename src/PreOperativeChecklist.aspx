<%@ Page AutoEventWireup="false" Inherits="Theatre_PreOperativeChecklist" %>
<!DOCTYPE html>
<html>
<head>
    <title>Pre-operative checklist</title>
    <script type="text/javascript">
        function ShowError(kind, message) {
            document.getElementById('divMessage').textContent = kind + ': ' + message;
        }
        document.addEventListener('change', function (e) {
            var box = e.target;
            if (!box.classList.contains('clsYes') && !box.classList.contains('clsNo')) return;
            var row = box.closest('tr');
            var yes = row.querySelector('.clsYes'), no = row.querySelector('.clsNo');
            if (box.checked) (box === yes ? no : yes).checked = false;
            row.querySelector('.DivYesQuest').style.display = yes.checked ? '' : 'none';
            row.querySelector('.DivNoQuest').style.display = no.checked ? '' : 'none';
        });
    </script>
</head>
<body>
    <form id="form1" runat="server">
        <asp:ScriptManager ID="ScriptManager1" runat="server" />
        <h3>Pre-operative checklist <span id="EntryDate" runat="server"></span></h3>
        <div id="divMessage"></div>
        <asp:UpdatePanel ID="UpdatePanel1" runat="server">
            <ContentTemplate>
                <asp:PlaceHolder ID="PlaceCheckList" runat="server" />
                <asp:Button ID="btnSave" runat="server" Text="Save" />
            </ContentTemplate>
        </asp:UpdatePanel>
        <button id="btnPrev" runat="server" type="button">Previous</button>
        <button id="btnSkip" runat="server" type="button">Skip</button>
    </form>
</body>
</html>
