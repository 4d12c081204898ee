// Client functions of the users list (tools_users.aspx): add, copy and delete a user; sort the list.

function AddRecord(project) {
    location.href = 'tools_userdetail.aspx?action=ADD&projectname=' + encodeURIComponent(project);
}
function CopyRecord(username, project) {
    location.href = 'tools_userdetail.aspx?action=COPY&username=' + encodeURIComponent(username) + '&projectname=' + encodeURIComponent(project);
}
function DeleteRecord(username, project, token) {
    if (confirm("Delete the user '" + username + "'?"))
        location.href = 'tools_users.aspx?deleterecord=' + encodeURIComponent(username) + '&projectname=' + encodeURIComponent(project) + '&token=' + encodeURIComponent(token);
}
function SortUsers(field) {
    location.href = 'tools_users.aspx?sort=' + field + '&projectname=' + encodeURIComponent(new URLSearchParams(location.search).get('projectname') || '');
}
