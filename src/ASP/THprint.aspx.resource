
    <script type="text/javascript">
function SetDialog() { document.getElementById('PrintAreaDiv').style.display = 'none';
 document.getElementById('DivListSurgeryDetails').style.display = ''; }
                                       var sPrintPage = '';
function ShowError(title, message) { var d = document.createElement('div'); d.className = 'ErrorMessage';
 d.appendChild(document.createTextNode(title + ': ' + message)); document.body.insertBefore(d, document.body.firstChild);
 if (document.getElementById('tblSurgeryList')) { SetDialog(); } }
                               window.onload = function () { if ('' == 'P') { window.print(); } };
        // The close image closes the preview: the parent window's dialog when there is one, else the window.
        function ClosePreview() {
            var p = window.parent;
            if (p && p !== window && p.$ && p.$.fn.dialog) { p.$('.ui-dialog-content').dialog('close'); } else { window.close(); }
        }
        document.addEventListener('click', function (e) { if (e.target && e.target.id == 'imgbtnclose') { ClosePreview(); } });
    </script>
    <style type="text/css">
        body { font-family: Arial, Helvetica, sans-serif; font-size: 12px; color: #000; margin: 8px; }
        .PrintToolbar { text-align: right; padding: 4px; }
        .PrintToolbar a { margin-right: 8px; }
        .ErrorMessage { border: 1px solid #c00; background: #fee; color: #c00; padding: 6px; margin-bottom: 6px; }
        .PrintHeader { text-align: center; margin-bottom: 8px; }
        .PrintHeader h1 { font-size: 18px; margin: 0; }
        .PrintTitle { font-size: 14px; font-weight: bold; text-align: center; margin: 6px 0; }
        .PrintSubTitle { font-size: 13px; margin: 10px 0 4px 0; border-bottom: 1px solid #999; }
        .CommonTable { border-collapse: collapse; margin-bottom: 6px; }
        .CommonTable th, .CommonTable td { border: 1px solid #e5e5e5; padding: 3px 5px; text-align: left; vertical-align: top; }
        .CommonTable th { background: #efeded; }
        .RulledTable { border-collapse: collapse; width: 100%; }
        .RulledTable th, .RulledTable td { border: 1px solid #bbb; padding: 4px; text-align: left; vertical-align: top; }
        .RulledTable th { background: #efeded; }
        .TAL { text-align: left; background: #f5f5f5; }
        .subheads { font-weight: bold; background: #efeded; }
        .TableData td { padding: 2px 4px; }
        .LGBorder { border: 1px solid #ddd; }
        @media print { .PrintToolbar, #imgbtnclose, .ErrorMessage { display: none !important; } body { margin: 0; } }
    </style>
                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                  
                    <table class="RulledTable" id="tblSurgeryList" cellspacing="0" cellpadding="4">
                        <thead>
                            <tr>
                                <th>Sl#</th>
                                <th>Requested on</th>
                                <th>Surgery</th>
                                <th>Surgery date</th>
                                <th>Doctor</th>
                                <th>Select</th>
                            </tr>
                        </thead>
                        <tbody>                                                                                                                                                                                                                                                                                                                                        
        </div>
        <div id="divPrintMain">
            <div class="PrintToolbar">
                <a href="javascript:window.print();">Print</a>
                                                                                                                                                                                                                                                                                        