// Browser script of UniteDropDownList (not of ZENVORIAUniteList, whose functions have the same names).
// lst_change(value, nextListId, arrayName, flag) fills the next list with the rows (pid, id, txt) of the
// array whose pid is value, after the IsShowItem prompt unless that is "null"; with flag false it selects
// again what the control's txtValue keeps. lstLast_change(idPrefix, controlId) keeps the values and texts
// of the lists idPrefix + 2, 3, ... in txtValue and txtText, joined with "|".
function lst_change(value, nextListId, arrayName, flag) {
	var next = document.getElementById(nextListId), rows = window[arrayName] || [];
	next.options.length = 0;
	if (IsShowItem != "null") next.options.add(new Option(IsShowItem, "0"));
	for (var i = 0; i < rows.length; i++)
		if (rows[i][0] == value) next.options.add(new Option(rows[i][2], rows[i][1]));
	if (!flag) {
		var level = parseInt(nextListId.replace(/.*lst/, ''), 10);
		var kept = document.getElementById(nextListId.replace(/lst\d+$/, 'txtValue')).value.split('|')[level - 2];
		if (kept) next.value = kept;
	}
	if (next.onchange) next.onchange();
}
function lstLast_change(idPrefix, controlId) {
	var values = [], texts = [], list;
	for (var level = 2; (list = document.getElementById(idPrefix + level)) != null; level++) {
		values.push(list.value);
		texts.push(list.selectedIndex < 0 ? '' : list.options[list.selectedIndex].text);
	}
	document.getElementById(controlId + '_txtValue').value = values.join('|');
	document.getElementById(controlId + '_txtText').value = texts.join('|');
}
