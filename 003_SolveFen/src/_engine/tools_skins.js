// Client function of the skins page (tools_skins.aspx): a click on a skin of the collection downloads it into the project.

function downloadskin(project, skin, makeActive, collectionUrl) {
    location.href = 'tools_skins.aspx?projectname=' + encodeURIComponent(project) + '&action=downloadskin&skin=' + encodeURIComponent(skin) +
        (makeActive === 'true' ? '&makeactiveskin=true' : '');
}
