/*
 * Short example of the native program that embeds Mono and hosts 013 VELLATROTools:
 * it registers the InternalCall ProgressMessage, loads a project, calls the private static
 * VELLATROTools.RegisterEvents(project) and runs the calculation.
 *
 *   make            (needs gcc, pkg-config and libmono-2.0-dev)
 *   ./monohost <folder holding VELLATRO.exe and VELLATROTools.dll> <input.xml> <output.xml>
 *
 * It hosts 012 MonoTools the same way: registers ReceiveMessage and ReceiveStep, builds the
 * engine facade on the Extensions folder, calls MonoTools.RegisterRT2012Events(facade) and runs:
 *   ./monohost rt2012 <runner folder holding Engine.dll and Extensions/> <folder holding MonoTools.dll> <project.xml> <outDir/>
 */
#include <stdio.h>
#include <string.h>
#include <unistd.h>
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

/* MonoTools.MonoTools::ReceiveMessage(Object, String) and ::ReceiveStep(Object, int, int) */
static void receive_message(MonoObject *sender, MonoString *message)
{
    char *text = mono_string_to_utf8(message);
    printf("%s\n", text);
    mono_free(text);
}

static void receive_step(MonoObject *sender, int step, int total)
{
    printf("Progress : %d\n", total ? step * 100 / total : 0);
}

static void register_internal_calls(void)
{
    mono_add_internal_call("VELLATROTools.VELLATROTools::ProgressMessage", progress_message);
    mono_add_internal_call("MonoTools.MonoTools::ReceiveMessage", receive_message);
    mono_add_internal_call("MonoTools.MonoTools::ReceiveStep", receive_step);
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

/* Creates an object of the engine and runs its constructor taking one string (or none). */
static MonoObject *create(MonoDomain *domain, MonoClass *klass, const char *arg)
{
    MonoObject *obj = mono_object_new(domain, klass);
    void *args[1] = { arg ? mono_string_new(domain, arg) : NULL };
    mono_runtime_invoke(mono_class_get_method_from_name(klass, ".ctor", arg ? 1 : 0), obj, arg ? args : NULL, NULL);
    return obj;
}

static int run_rt2012(MonoDomain *domain, char **argv)
{
    MonoImage *engine = open_image(domain, argv[2], "Engine.dll");
    MonoImage *tools = open_image(domain, argv[3], "MonoTools.dll");
    if (!engine || !tools || chdir(argv[2]))
        return 1;
    mono_domain_set_config(domain, argv[2], "monohost.config"); /* XmlSerializer reads the configuration system */
    MonoClass *facade_class = mono_class_from_name(engine, "RT2012", "RT_Facade");
    MonoClass *project_class = mono_class_from_name(engine, "RT2012", "RT_Data_Projet");
    MonoObject *facade = create(domain, facade_class, "Extensions");
    void *out_args[1] = { mono_string_new(domain, argv[5]) };
    mono_runtime_invoke(mono_class_get_method_from_name(facade_class, "set_OutputPath", 1), facade, out_args, NULL);
    MonoObject *project = create(domain, project_class, NULL);
    MonoObject *exc = NULL;
    void *load_args[1] = { mono_string_new(domain, argv[4]) };
    mono_runtime_invoke(mono_class_get_method_from_name(project_class, "Load_From_XMLFile", 1), project, load_args, &exc);
    if (exc) {
        fprintf(stderr, "Load_From_XMLFile failed\n");
        return 1;
    }
    if (call_register_events(tools, "MonoTools.MonoTools:RegisterRT2012Events(object)", facade))
        return 1;
    void *run_args[1] = { project };
    mono_runtime_invoke(mono_class_get_method_from_name(facade_class, "Run_From_Project", 1), facade, run_args, &exc);
    if (exc)
        fprintf(stderr, "Run_From_Project failed\n");
    return exc ? 1 : 0;
}

int main(int argc, char **argv)
{
    int rt2012 = argc == 6 && strcmp(argv[1], "rt2012") == 0;
    if (!rt2012 && argc != 4) {
        fprintf(stderr, "usage: %s <assembly folder> <input.xml> <output.xml>\n", argv[0]);
        return 2;
    }
    mono_config_parse(NULL);
    MonoDomain *domain = mono_jit_init("monohost");
    register_internal_calls();
    if (rt2012)
        return run_rt2012(domain, argv);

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
