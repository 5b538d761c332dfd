/*
 * Short example of the native program that embeds Mono and hosts 013 VELLATROTools:
 * it registers the InternalCall ProgressMessage, loads a project, calls the private static
 * VELLATROTools.RegisterEvents(project) and runs the calculation.
 *
 *   make            (needs gcc, pkg-config and libmono-2.0-dev)
 *   ./monohost <folder holding VELLATRO.exe and VELLATROTools.dll> <input.xml> <output.xml>
 *
 * Another bridge (012 MonoTools.RegisterRT2012Events) registers its own internal calls in
 * register_internal_calls() and is invoked the same way as call_register_events() below.
 */
#include <stdio.h>
#include <mono/jit/jit.h>
#include <mono/metadata/assembly.h>
#include <mono/metadata/debug-helpers.h>
#include <mono/metadata/mono-config.h>

static short last_progress = -1;

/* VELLATROTools.VELLATROTools::ProgressMessage(Int16) */
static void progress_message(short value)
{
    if (value != last_progress) {
        printf("Progress : %d\n", value);
        last_progress = value;
    }
}

static void register_internal_calls(void)
{
    mono_add_internal_call("VELLATROTools.VELLATROTools::ProgressMessage", progress_message);
}

static MonoImage *open_image(MonoDomain *domain, const char *dir, const char *file)
{
    char path[4096];
    snprintf(path, sizeof path, "%s/%s", dir, file);
    MonoAssembly *assembly = mono_domain_assembly_open(domain, path);
    if (!assembly) {
        fprintf(stderr, "cannot load %s\n", path);
        return NULL;
    }
    return mono_assembly_get_image(assembly);
}

/* Invokes a static bridge method "Namespace.Class:Method(object)" on the given object. */
static int call_register_events(MonoImage *image, const char *desc, MonoObject *target)
{
    MonoMethodDesc *d = mono_method_desc_new(desc, 1);
    MonoMethod *method = mono_method_desc_search_in_image(d, image);
    mono_method_desc_free(d);
    if (!method) {
        fprintf(stderr, "%s not found\n", desc);
        return 1;
    }
    void *args[1] = { target };
    mono_runtime_invoke(method, NULL, args, NULL);
    return 0;
}

int main(int argc, char **argv)
{
    if (argc != 4) {
        fprintf(stderr, "usage: %s <assembly folder> <input.xml> <output.xml>\n", argv[0]);
        return 2;
    }
    mono_config_parse(NULL);
    MonoDomain *domain = mono_jit_init("monohost");
    register_internal_calls();

    MonoImage *engine = open_image(domain, argv[1], "VELLATRO.exe");
    MonoImage *tools = open_image(domain, argv[1], "VELLATROTools.dll");
    if (!engine || !tools)
        return 1;

    MonoClass *klass = mono_class_from_name(engine, "VELLATRO", "VELLATRO_PROJET");
    MonoObject *project = mono_object_new(domain, klass);
    mono_runtime_object_init(project);

    MonoObject *exc = NULL;
    void *load_args[1] = { mono_string_new(domain, argv[2]) };
    mono_runtime_invoke(mono_class_get_method_from_name(klass, "XMLLoad", 1), project, load_args, &exc);
    if (exc) {
        fprintf(stderr, "XMLLoad failed\n");
        return 1;
    }

    if (call_register_events(tools, "VELLATROTools.VELLATROTools:RegisterEvents(object)", project))
        return 1;

    void *run_args[1] = { mono_string_new(domain, argv[3]) };
    MonoString *message = (MonoString *)mono_runtime_invoke(
        mono_class_get_method_from_name(klass, "RUN", 1), project, run_args, NULL);
    char *text = mono_string_to_utf8(message);
    printf("%s", text);
    mono_free(text);

    mono_jit_cleanup(domain);
    return 0;
}
