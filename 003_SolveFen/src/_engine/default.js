// Client functions of the Manage Projects page (_engine/default.aspx).

// Shows the form that names a new project made from the template folder; btnCreateProject posts it.
function ShowAddForm(templateFolder, title) {
    document.getElementById('txtTemplate').value = templateFolder;
    document.getElementById('spanAddTitle').textContent = title;
    document.getElementById('divAddForm').style.display = '';
    document.getElementById('txtCreateProjectName').focus();
}

// Shows the form that sets the password of this page; btnAssignPassword posts it.
function ShowAppPasswordPrompt() {
    document.getElementById('divPasswordForm').style.display = '';
    document.getElementById('txtAssignPassword').focus();
}

// Posts btnRemovePassword with both password boxes empty.
function RemoveFormPassword() {
    if (!confirm('Remove the password of this form?')) return;
    document.getElementById('txtAssignPassword').value = '';
    document.getElementById('txtAssignPassword_confirm').value = '';
    document.getElementById('btnRemovePassword').click();
}

// The selected row of the project grid, or null.
function SelectedRow() {
    return $find('grid_projects').get_masterTableView().get_selectedItems()[0] || null;
}

function SelectedProject() {
    var row = SelectedRow();
    if (!row) alert('Please select a project.');
    return row ? row.get_cell('projects').textContent : '';
}

// btnOpen: opens the selected project in the whole browser window.
function OpenProject() {
    var name = SelectedProject();
    if (name) window.open('../' + name + '/default.aspx', '_top');
}

function ConfirmDelete() {
    var name = SelectedProject();
    return name != '' && confirm("Delete the project '" + name + "'? This cannot be undone.");
}

// btnProjectInfo (hosted admin): the selected project's account and settings in a dialog; its Save reloads this page.
function ShowProjectInfo() {
    var name = SelectedProject(), account = name ? SelectedRow().get_cell('hostedemail') : null;
    if (name) radopen('ProjectInfo.aspx?projectname=' + encodeURIComponent(name) + '&account=' + encodeURIComponent(account ? account.textContent.trim() : ''), 'ProjectInfo').setSize(500, 300);
}

// AsyncUpload1: once a .dhc.zip file is chosen, post it with btnUploadTrigger.
function UploadFileSelected(sender, args) {
    document.getElementById('btnUploadTrigger').click();
}

// btnCopyProject / btnRenameProject: asks for the new name of the selected project and puts it in the text box the button posts.
function PromptProjectName(textBoxId, action) {
    var name = SelectedProject();
    if (!name) return false;
    var to = prompt(action + " the project '" + name + "' to:", name);
    if (!to) return false;
    document.getElementById(textBoxId).value = to;
    return true;
}

// btnShowAccountDetails (HostedAccounts.aspx): the selected account's details in a dialog.
function ShowAccountDetails() {
    var row = $find('grid_accounts').get_masterTableView().get_selectedItems()[0];
    if (!row) alert('Please select an account.');
    else radopen('HostedAccountDetail.aspx?accountname=' + encodeURIComponent(row.get_cell('account').textContent.trim()), 'AccountDetails');
}
