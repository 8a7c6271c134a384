// The forms' own script: myCheck() tests each input that carries ZENVORIATextBox's check attribute.
function myCheck() {
	var inputs = document.querySelectorAll('[check]');
	for (var i = 0; i < inputs.length; i++) {
		if (!new RegExp(inputs[i].getAttribute('check')).test(inputs[i].value)) {
			alert(inputs[i].getAttribute('warning') || '');
			inputs[i].focus();
			return false;
		}
	}
	return true;
}
