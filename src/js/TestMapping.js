// Client functions that the scripts registered by TestMapping.aspx call.

function ShowError(kind, message) {
    alert(kind + ': ' + message);
}

function SetDatatable(tableId) {
    $('#' + tableId).addClass('DataTable');
}

// Typing in the footer's procedure name lists the matching procedures under it. The handler is
// bound to the document, so it keeps working after an asynchronous postback renders the footer anew.
$(document).on('input', '[id$=txtProcedureName]', function () {
    var list = $('#divProcedureList').empty().hide();
    var word = $(this).val();
    if (word === '') return;
    $.ajax({
        type: 'POST',
        url: 'TestMapping.aspx/LoadData',
        contentType: 'application/json; charset=utf-8',
        dataType: 'json',
        data: JSON.stringify({ x: { Word: word } }),
        success: function (result) {
            if (result.d !== '' && result.d !== '0') list.html(result.d).show();
        }
    });
});

function InsertWord(description, pdCode, pgCode) {
    $('[id$=txtProcedureName]').val(description);
    $('[id$=hidFooterProcedureCode]').val(pdCode);
    $('[id$=hidFooterPGCode]').val(pgCode);
    $('#divProcedureList').empty().hide();
}
