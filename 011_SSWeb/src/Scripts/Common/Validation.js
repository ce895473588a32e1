// Client validation of the settings controls: each setting registers its field with $vc and the
// validation modules it lists; modules holds the modules' messages (modules['vmEmail_txt']).
var modules = {};

var ValidationModules = {
    vmNotBlank: function (v) { return v.replace(/\s/g, '').length > 0; },
    vmEmail: function (v) { return v == '' || /^[^@\s]+@[^@\s]+\.[^@\s]+$/.test(v); },
    vmNotEmail: function (v) { return v.indexOf('@') < 0; },
    vmNumber: function (v) { return /^-?\d*$/.test(v); },
    vmFloat: function (v) { return /^-?\d*([.,]\d+)?$/.test(v); },
    vmNumberGreater: function (v, p) { return v == '' || parseFloat(v) >= p.vmNumberGreater; },
    vmNumberLess: function (v, p) { return v == '' || parseFloat(v) <= p.vmNumberLess; },
    vmIP: function (v) { return v == '' || /^(\d{1,3}\.){3}\d{1,3}$/.test(v); },
    vmMustMatch: function (v, p) { var other = document.getElementById(p.vmMustMatchField); return !other || other.value == v; }
};

function $vc(settings, focused) {
    var field = document.getElementById(settings.vcID);
    if (!field) return;
    if (focused) field.focus();
    var check = function () {
        var failed = null;
        for (var i = 0; i < settings.VMs.length && !failed; i++) {
            var test = ValidationModules[settings.VMs[i]];
            if (test && !test(field.value, settings.VPs)) failed = settings.VMs[i];
        }
        field.title = failed ? (modules[failed + '_txt'] || settings.lt) : '';
        field.className = field.className.replace(/ ?invalid/, '') + (failed ? ' invalid' : '');
    };
    if (field.addEventListener) field.addEventListener('change', check, false);
}
