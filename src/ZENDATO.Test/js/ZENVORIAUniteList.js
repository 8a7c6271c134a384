// Browser script of ZENVORIAUniteList: its lists (ids ending in Lst*0, Lst*1, ...) call lst_change(this)
// and, the last one, lstLast_change(this). The rows of list n come from the array ClientID + "arr" + n
// that the control writes (pid, id, txt).
function unite_parts(list) {
	var at = list.id.lastIndexOf('Lst*');
	return { id: list.id.substring(0, at - 1), level: parseInt(list.id.substring(at + 4), 10) };
}
function unite_list(p, level) {
	return document.getElementById(p.id + '_Lst*' + level);
}
function unite_keep(p) {
	var values = [], texts = [], list;
	for (var level = 0; (list = unite_list(p, level)) != null; level++) {
		values.push(list.value);
		texts.push(list.selectedIndex < 0 ? '' : list.options[list.selectedIndex].text);
	}
	document.getElementById(p.id + '_TxtValue').value = values.join('|');
	document.getElementById(p.id + '_TxtText').value = texts.join('|');
}
function lst_change(list) {
	var p = unite_parts(list), lower;
	for (var level = p.level + 1; (lower = unite_list(p, level)) != null; level++) {
		var rows = window[p.id + 'arr' + level] || [], parent = unite_list(p, level - 1).value;
		lower.options.length = 0;
		for (var i = 0; i < rows.length; i++)
			if (rows[i][0] == parent) lower.options.add(new Option(rows[i][2], rows[i][1]));
	}
	unite_keep(p);
}
function lstLast_change(list) {
	unite_keep(unite_parts(list));
}
