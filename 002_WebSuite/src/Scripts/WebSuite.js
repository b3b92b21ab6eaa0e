/* WebSuite.js: client functions shared by the WebSuite pages (type-ahead lists, number and date entry, help,
   closing a page). Pages include it as ../Scripts/WebSuite.js. */

// The application's root address, taken from this script's own address (<root>Scripts/WebSuite.js).
var WebSuiteRoot = (function () {
    var s = document.getElementsByTagName('script');
    for (var i = s.length - 1; i >= 0; i--) {
        var m = /^(.*\/)Scripts\/WebSuite\.js(\?.*)?$/i.exec(s[i].src || '');
        if (m) return m[1];
    }
    return '../';
})();

/* ---- Type-ahead lists ----------------------------------------------------------------------------------------
   A page keeps each list as a table in Session (rows "ID |. text |. ..."); GetItems.ashx returns the rows that match
   what was typed. The matches show in the page's <select id="lstMatch">; Up/Down move in it, Enter or a click picks
   a row: the box gets the row's ID and its change event runs (an AutoPostBack box posts back). */

// onkeyup of a box: rows whose ID begins with (bStartsWith) or contains the typed text.
function GetItems(txt, evt, sessionKey, bStartsWith) {
    fp_LookupList(txt, evt, sessionKey, bStartsWith, 0);
}

// onkeyup of the PO number box: rows "POID |. PONumber | VendorID" matched on the number; picking one also puts its
// POID into HiddenFieldPOID, which the page loads on the postback.
function GetItemsExistingPO(txt, evt, sessionKey, bStartsWith) {
    fp_LookupList(txt, evt, sessionKey, bStartsWith, 1);
}

// onblur of a box: hides the list (a moment later, so that a click on the list still lands).
function hideListbox(listID, txtID) {
    setTimeout(function () {
        var lst = document.getElementById(listID);
        if (lst) lst.style.display = 'none';
    }, 250);
}

function fp_LookupList(txt, evt, sessionKey, bStartsWith, field) {
    evt = evt || window.event;
    var lst = document.getElementById('lstMatch');
    if (!lst || !evt) return;
    var code = evt.keyCode;
    if (!txt.getAttribute('data-lookup')) {
        // Up, Down and Enter act on the list while the focus stays in the box.
        txt.setAttribute('data-lookup', '1');
        var prev = txt.onkeydown;
        txt.onkeydown = function (e) {
            e = e || window.event;
            var open = lst.style.display != 'none' && lst.options.length > 0 && lst.getAttribute('data-for') == txt.id;
            if (open && (e.keyCode == 38 || e.keyCode == 40)) {
                var i = lst.selectedIndex + (e.keyCode == 40 ? 1 : -1);
                lst.selectedIndex = Math.max(0, Math.min(lst.options.length - 1, i));
                return false;
            }
            if (open && e.keyCode == 13 && lst.selectedIndex >= 0) {
                fp_PickMatch(txt, lst);
                return false;
            }
            if (e.keyCode == 27) lst.style.display = 'none';
            return prev ? prev.call(txt, e) : true;
        };
    }
    if (code == 13 || code == 27 || (code >= 37 && code <= 40) || code == 9 || code == 16) return;
    var xhr = new XMLHttpRequest();
    xhr.open('GET', WebSuiteRoot + 'GetItems.ashx?key=' + encodeURIComponent(sessionKey) + '&text=' +
        encodeURIComponent(txt.value) + '&start=' + (bStartsWith ? '1' : '0') + '&field=' + field +
        '&t=' + new Date().getTime(), true);
    xhr.onreadystatechange = function () {
        if (xhr.readyState == 4 && xhr.status == 200) fp_ShowMatches(txt, lst, xhr.responseText, field);
    };
    xhr.send(null);
}

function fp_ShowMatches(txt, lst, text, field) {
    var rows = text.split('\n');
    lst.options.length = 0;
    for (var i = 0; i < rows.length; i++) {
        if (rows[i] == '') continue;
        var f = rows[i].split(' |. ');
        lst.options[lst.options.length] = new Option(field > 0 ? f.slice(field).join(' |. ') : rows[i], rows[i]);
    }
    if (lst.options.length == 0 || txt.value == '') {
        lst.style.display = 'none';
        return;
    }
    var r = txt.getBoundingClientRect();
    var sx = window.pageXOffset || document.documentElement.scrollLeft;
    var sy = window.pageYOffset || document.documentElement.scrollTop;
    lst.style.left = (r.left + sx) + 'px';
    lst.style.top = (r.bottom + sy) + 'px';
    lst.style.minWidth = (r.right - r.left) + 'px';
    lst.setAttribute('data-for', txt.id);
    lst.setAttribute('data-field', field);
    // Picked on mousedown, before the box loses the focus (and would post back what was typed so far).
    lst.onmousedown = function (e) {
        var t = e ? e.target : null;
        if (t && t.tagName == 'OPTION') {
            lst.selectedIndex = t.index;
            if (e.preventDefault) e.preventDefault();
            fp_PickMatch(txt, lst);
        }
    };
    lst.onclick = function () { fp_PickMatch(txt, lst); };
    lst.style.display = 'block';
}

function fp_PickMatch(txt, lst) {
    if (lst.selectedIndex < 0) return;
    var f = lst.options[lst.selectedIndex].value.split(' |. ');
    lst.style.display = 'none';
    if (lst.getAttribute('data-field') == '1') {
        var hid = document.getElementById('HiddenFieldPOID');
        if (hid) hid.value = f[0];
        txt.value = (f[1] || '').split(' | ')[0];
    } else {
        txt.value = f[0];
        // Activity and expense rows carry their kind in the third field.
        var chk = document.getElementById('chkdServiceOrExp');
        if (chk && f.length > 2 && (f[2] == 'Service' || f[2] == 'Expense')) chk.checked = (f[2] == 'Service');
    }
    txt.focus();
    if (txt.onchange) txt.onchange();
}

/* ---- Numbers ------------------------------------------------------------------------------------------------ */

function fp_DecimalSeparator() {
    if (typeof gs_DecimalSeparator != 'undefined' && gs_DecimalSeparator) return gs_DecimalSeparator;
    return '.';
}

// A number typed in the user's format ("1,234.50", "$12.00"); 0 when there is none.
function fp_ParseNumber(s) {
    var sep = fp_DecimalSeparator(), out = '';
    s = String(s == null ? '' : s);
    for (var i = 0; i < s.length; i++) {
        var c = s.charAt(i);
        if (c >= '0' && c <= '9') out += c;
        else if (c == sep) out += '.';
        else if (c == '-' && out == '') out += c;
    }
    var n = parseFloat(out);
    return isNaN(n) ? 0 : n;
}

function fp_FormatNumber(n, decimals) {
    return n.toFixed(decimals).replace('.', fp_DecimalSeparator());
}

// onkeypress of a number box: lets through digits, the decimal separator, a minus sign and editing keys.
function NumericOnly(evt) {
    evt = evt || window.event;
    var c = evt.charCode != null ? evt.charCode : evt.keyCode;
    if (c == 0 || c < 32) return true;
    var ch = String.fromCharCode(c);
    return (ch >= '0' && ch <= '9') || ch == fp_DecimalSeparator() || ch == '-';
}

// onblur of Units, Rate and Amount: Amount = Units x Rate, or, after Amount was typed, Rate = Amount / Units.
// Decimals from the page's txtDecPlaces.
function calcAmount(src) {
    var u = document.getElementById('txtUnits'), r = document.getElementById('txtrate'), a = document.getElementById('txtAmount');
    if (!u || !r || !a) return;
    var d = document.getElementById('txtDecPlaces');
    var decimals = parseInt(d ? d.value : '', 10);
    if (isNaN(decimals) || decimals < 0) decimals = 2;
    var units = fp_ParseNumber(u.value), rate = fp_ParseNumber(r.value);
    if (src == 'txtAmount') {
        if (units != 0) r.value = fp_FormatNumber(fp_ParseNumber(a.value) / units, decimals);
        a.value = fp_FormatNumber(fp_ParseNumber(a.value), decimals);
    } else {
        a.value = fp_FormatNumber(units * rate, decimals);
    }
}

// onblur of a number box: a value too large for the data file is refused and reset to 0.
function CheckOverFlow(txt) {
    if (Math.abs(fp_ParseNumber(txt.value)) > 999999999.99) {
        alert('The value is too large.');
        txt.value = '0';
        txt.focus();
        return false;
    }
    return true;
}

// onkeydown of the Rate box: Tab leaves it with the amount worked out.
function catchTab(evt) {
    evt = evt || window.event;
    if (evt && evt.keyCode == 9) calcAmount('txtrate');
    return true;
}

/* ---- Dates -------------------------------------------------------------------------------------------------- */

// onchange of the day, month and year lists: a day past the end of the month is moved back to its last day.
function validateDates2(dayID, monthID, yearID) {
    var dd = document.getElementById(dayID), mm = document.getElementById(monthID), yy = document.getElementById(yearID);
    if (!dd || !mm || !yy) return true;
    var day = parseInt(dd.value, 10), month = parseInt(mm.value, 10), year = parseInt(yy.value, 10);
    if (isNaN(day) || isNaN(month) || isNaN(year)) return true;
    var last = new Date(year, month, 0).getDate();
    if (day <= last) return true;
    alert('Invalid date: the month has ' + last + ' days.');
    dd.value = String(last);
    return false;
}

/* ---- Purchase order ----------------------------------------------------------------------------------------- */

// onclick of the Active box of a PO with received items: unticking asks first; HiddenInActivePO = 1 tells the
// server the user agreed.
function MsgInCaseChangedToInactivePO(label) {
    var chk = document.getElementById('ChkIsActive'), hid = document.getElementById('HiddenInActivePO');
    if (!chk || !hid) return;
    if (chk.checked) {
        hid.value = '0';
    } else if (confirm('Items have been received against this ' + label + '. Do you want to make it inactive?')) {
        hid.value = '1';
    } else {
        chk.checked = true;
        hid.value = '0';
    }
}

/* ---- Help and closing --------------------------------------------------------------------------------------- */

// Opens a help topic ("/Topic.htm") of the application's Help folder, in its own window or (bSameWindow) here.
function DisplayHelp(topic, bSameWindow) {
    var url = WebSuiteRoot + 'Help' + topic;
    if (bSameWindow) {
        window.location.href = url;
    } else {
        var w = window.open(url, 'Help', 'status=0,toolbar=0,scrollbars=1,resizable=1,width=800,height=600');
        if (w) w.focus();
    }
}

// Leaves a page: bCloseWindow closes a page that was opened in its own window; otherwise the browser goes back to
// the application's start page.
function LogoutNavigator(bCloseWindow) {
    if (bCloseWindow && window.opener) {
        window.close();
        return;
    }
    window.location.href = WebSuiteRoot + 'Default.aspx';
}


/* ---- Allocate Hours & Units page (AllocateHrsUnits/Project_AllocateHrsUnits.aspx) ----------------------------- */

// onkeyup of the project, employee and activity boxes: the type-ahead list of Session(sessionKey). Picking a row also
// puts the row's kind (its last field: EMP, VEN or IsGroup; Activity, ActivityGroup, Expense or ExpenseGroup) into
// the hidden field hiddenID; typing clears it.
function AllocateGetItems(txt, evt, sessionKey, hiddenID) {
    var hid = hiddenID ? document.getElementById(hiddenID) : null;
    if (!txt.getAttribute('data-allocate')) {
        txt.setAttribute('data-allocate', '1');
        var prev = txt.onchange;
        txt.onchange = function () {
            var lst = document.getElementById('lstMatch');
            if (hid && lst && lst.selectedIndex >= 0 && lst.getAttribute('data-for') == txt.id) {
                var f = lst.options[lst.selectedIndex].value.split(' |. ');
                if (f[0] == txt.value) hid.value = f[f.length - 1];
            }
            return prev ? prev.apply(txt, arguments) : true;
        };
    }
    var code = evt ? evt.keyCode : 0;
    if (hid && evt && !(code == 13 || code == 27 || code == 9 || code == 16 || (code >= 37 && code <= 40))) hid.value = '';
    // The list button opens the whole list.
    fp_LookupList(txt, evt || { keyCode: 0 }, sessionKey, true, 0);
}

// onclick of Allocate: an employee and a project are needed, dates must be dates and the start may not be after
// the end. Returns false (and says why) to keep the form from posting.
function formValidation() {
    var v = function (id) { var e = document.getElementById(id); return e ? e.value.replace(/^\s+|\s+$/g, '') : ''; };
    if (v('txtProject') == '') { alert('Please enter a project.'); return false; }
    if (v('txtEmployee') == '') { alert('Please enter an employee.'); return false; }
    var s = fp_AllocateParseDate(v('txtStartDate')), e = fp_AllocateParseDate(v('txtEndDate'));
    if (v('txtStartDate') != '' && s == null) { alert('Start Date is not a date.'); return false; }
    if (v('txtEndDate') != '' && e == null) { alert('End Date is not a date.'); return false; }
    if (s && e && s > e) { alert('Start Date of the Task cannot be after End Date'); return false; }
    return true;
}

// A date typed in the page's format (hidden field currentDateCulture, e.g. "m/d/yy" or "dd.mm.yy"); null if none.
function fp_AllocateParseDate(text) {
    var c = document.getElementById('currentDateCulture');
    var order = ((c && c.value) || 'm/d/yy').replace(/[^dmy]+/g, ' ').replace(/(\w)\1+/g, '$1').split(' ');
    var parts = text.split(/[^0-9]+/);
    if (text == '' || parts.length < 3) return null;
    var d, m, y;
    for (var i = 0; i < 3; i++) {
        if (order[i] == 'd') d = +parts[i]; else if (order[i] == 'm') m = +parts[i]; else y = +parts[i];
    }
    if (y < 100) y += 2000;
    var dt = new Date(y, m - 1, d);
    return (dt.getMonth() == m - 1 && dt.getDate() == d) ? dt : null;
}

// The "Data saved / updated / deleted successfully" note, shown for a few seconds in the middle ('MID') or at the
// top of the page.
function gf_DisplayUpdateAddMessage(msg, where) {
    var show = function () {
        var div = document.createElement('div');
        div.className = 'BQUpdateAddMessage';
        div.appendChild(document.createTextNode(msg));
        div.style.cssText = 'position:fixed;left:50%;transform:translateX(-50%);padding:8px 16px;background:#ffffe0;' +
            'border:1px solid #999;z-index:200;top:' + (where == 'MID' ? '45%' : '10px');
        document.body.appendChild(div);
        setTimeout(function () { if (div.parentNode) div.parentNode.removeChild(div); }, 3000);
    };
    if (document.body) show(); else window.addEventListener('load', show);
}

// onclick of the memo's clock: adds the current date and time, in the user's .NET pattern (e.g. "M/d/yyyy h:mm tt"),
// on a new line of the memo box.
function insertTimeStamp(textboxID, pattern) {
    var txt = document.getElementById(textboxID);
    if (!txt || txt.readOnly) return;
    var n = new Date(), h = n.getHours();
    var two = function (x) { return (x < 10 ? '0' : '') + x; };
    var map = {
        yyyy: n.getFullYear(), yy: two(n.getFullYear() % 100), MM: two(n.getMonth() + 1), M: n.getMonth() + 1,
        dd: two(n.getDate()), d: n.getDate(), HH: two(h), H: h, hh: two(h % 12 || 12), h: h % 12 || 12,
        mm: two(n.getMinutes()), ss: two(n.getSeconds()), tt: h < 12 ? 'AM' : 'PM'
    };
    var stamp = (pattern || 'M/d/yyyy h:mm tt').replace(/yyyy|yy|MM|M|dd|d|HH|H|hh|h|mm|ss|tt/g, function (t) { return map[t]; });
    txt.value = txt.value + (txt.value == '' ? '' : '\n') + stamp + ' ';
    txt.focus();
}

// onclick of Print: shows or hides the page's report links.
function AllocateTogglePrint(id) {
    var s = document.getElementById(id);
    if (s) s.style.display = (s.style.display == 'none' ? 'inline' : 'none');
    return false;
}
