// Notifications: notifier.spawn({ elem, type, text }) shows the text in the element the selector
// names (e.g. 'div.tiptext'), marked with its type (success, error, ...), and fades it after a while.
var notifier = {
    spawn: function (options) {
        var show = function () {
            var el = document.querySelector(options.elem) || document.body;
            var note = document.createElement('div');
            note.className = 'notification ' + (options.type || '');
            note.appendChild(document.createTextNode(options.text || ''));
            el.appendChild(note);
            setTimeout(function () { if (note.parentNode) note.parentNode.removeChild(note); }, 10000);
        };
        if (document.body) show();
        else window.addEventListener('load', show, false);
    }
};
