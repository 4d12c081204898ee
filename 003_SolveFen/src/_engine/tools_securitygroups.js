// Client functions of the security group list (tools_SecurityGrouplist.aspx): add, copy and delete a group.

function AddRecord(project) {
    location.href = 'tools_SecurityGroupDetail.aspx?action=ADD&projectname=' + encodeURIComponent(project);
}
function CopyRecord(group, project) {
    location.href = 'tools_SecurityGroupDetail.aspx?action=COPY&securitygroup=' + encodeURIComponent(group) + '&projectname=' + encodeURIComponent(project);
}
function DeleteRecord(group, project, token) {
    if (confirm("Delete the security group '" + group + "'?"))
        location.href = 'tools_SecurityGrouplist.aspx?deleterecord=' + encodeURIComponent(group) + '&projectname=' + encodeURIComponent(project) + '&token=' + encodeURIComponent(token);
}
