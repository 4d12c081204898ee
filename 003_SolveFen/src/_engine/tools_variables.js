// Client functions of the variable list (tools_variables.aspx): add and delete a variable.
// A variable is written in the project's editor (<project>/editor.aspx?variable=).

function AddVariable(project) {
    location.href = '../' + encodeURIComponent(project) + '/editor.aspx?variable=_new_';
}
function Delete(name, project) {
    if (confirm("Delete the variable '" + name + "'?"))
        location.href = 'tools_variables.aspx?deletevariable=' + encodeURIComponent(name) + '&projectname=' + encodeURIComponent(project);
}
