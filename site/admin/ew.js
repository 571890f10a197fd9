// Browser-side checks of the edit and add forms: the functions that the pages' scripts call

// Page object, extended by each page with ValidateForm and ValidateRequired
function ew_Page(name) {
	this.Name = name;
}

// Shows the message, puts the focus on the field and keeps the form from posting
function ew_OnError(page, elm, msg) {
	alert(msg);
	elm.focus();
	return false;
}

function ew_HasValue(elm) {
	return elm.value.replace(/^\s+|\s+$/g, "") != "";
}

// An empty value passes: the required check is separate
function ew_CheckInteger(value) {
	return value == "" || /^[+-]?\d+$/.test(value);
}

// Phrases of the checks (as in App_Data/english.xml)
var ewLanguage = {
	phrases: { EnterRequiredField: "Please enter required field" },
	Phrase: function(id) {
		return this.phrases[id];
	}
};
