// Client functions of the page template list (tools_PageTemplates.aspx): add, copy and delete a template.
// A template is written in the project's editor (<project>/editor.aspx?template=).

function AddTemplate(project) {
    location.href = '../' + encodeURIComponent(project) + '/editor.aspx?template=_new_';
}
function CopyTemplate(id, project) {
    location.href = '../' + encodeURIComponent(project) + '/editor.aspx?template=_copy_&copyfrom=' + encodeURIComponent(id);
}
function DeleteTemplate(id, project) {
    if (confirm("Delete the template '" + id + "'?"))
        location.href = 'tools_PageTemplates.aspx?deletetemplate=' + encodeURIComponent(id) + '&projectname=' + encodeURIComponent(project);
}
