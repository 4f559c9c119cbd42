// Called by the report's Print link.
function Print() {
    window.print();
}
