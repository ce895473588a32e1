// The calendar script of Admin/frmActivityStats: its calendar posts back each choice and its date
// boxes are the browser's own date inputs, so the page calls no function of this file.
